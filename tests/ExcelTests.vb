Imports System.IO
Imports elveVo
Imports Exemplo.Program
Imports lanreTo
Imports Xunit

''' <summary>The providers that read Excel workbooks (tests/data) through XclDataReader.</summary>
Public Class ExcelTests

    ''' <summary>
    ''' Seeds the articles that the workbooks name, including X1, Y1 and Z1 for Pelletra. It also
    ''' adds the F1 supplier reference REF-B, which resolves to A2, a series for each document type
    ''' the providers write, and client C1, whose seller V1 and tax number 501 the Daltanor headers
    ''' are expected to copy.
    ''' </summary>
    Public Sub New()
        Prepare()
        Exec("insert into artigos (codigo, nome) values ('A1', 'Artigo 1'), ('A2', 'Artigo 2'), ('X1', 'Parafuso'), ('Y1', 'Porca'), ('Z1', 'Anilha')")
        Exec("insert into refsfornecedor (fornecedor, referencia, artigo) values ('F1', 'REF-B', 'A2')")
        Exec("insert into series (tipodoc, serie) values ('VFA', 1), ('INV', 1), ('FT', 1), ('VFC', 1)")
        Exec("insert into clientes (codigo, nome, vendedor, ncontrib) values ('C1', 'Cliente 1', 'V1', '501')")
    End Sub

    ''' <summary>
    ''' Workbooks are found under tests/data below Root.
    ''' </summary>
    Private Shared Function Livro(nome As String) As String
        Return Path.Combine(Root, "tests", "data", nome)
    End Function

    ''' <summary>
    ''' Taltevik provider over one sheet of taltevik.xlsx. ExtraParam01 to 05 name the sheet's
    ''' columns for code, supplier reference, quantity, price and discount. ExtraParam06 to 09 and
    ''' 11 set type VFA, series 1, sector COMPRAS, supplier F1 and warehouse W1, all of which the
    ''' assertions check.
    ''' </summary>
    Private Shared Function Taltevik(folha As String) As IDataProvider
        Return Abre(Importer.CustumerProviders.RsTaltevikCompras, "DataSource=" & Livro("taltevik.xlsx"), "Book=" & folha,
                    "ExtraParam01=Codigo", "ExtraParam02=RefFornecedor", "ExtraParam03=Qtd", "ExtraParam04=Preco", "ExtraParam05=Desc",
                    "ExtraParam06=VFA", "ExtraParam07=1", "ExtraParam08=COMPRAS", "ExtraParam09=F1", "ExtraParam10=<NOVO>", "ExtraParam11=W1")
    End Function

    <Fact>
    Public Sub Taltevik_ImportsRowsByCodeAndBySupplierReferenceIntoANewPurchase()
        Dim dp As IDataProvider = Taltevik("Book")

        ' Only the first listed document is imported, through the program's own Importa.
        ' Connections are closed before the database is queried.
        Dim doc As IsiDocComercial = Importa(dp, dp.DocumentosParaImportar.Rows(0)("Id"))
        dp.ConnectionsClose()

        Assert.True(Sucesso(doc.Res), doc.Res.Mensagem)
        Assert.Equal(1, Query("select 1 from gc_cab where tpdoc = 'VFA' and nnumdoc = 1 and terceiro = 'F1' and sector = 'COMPRAS'").Rows.Count)
        Dim lns As DataTable = Query("select artigo, descr, armazem, quant, prunit, txdesc from gc_lin where tpdocum = 'VFA' order by numlinha")
        Assert.Equal(3, lns.Rows.Count)
        ' The first line is informative and the data rows follow it. Rows are joined with the
        ' current culture, so the expected 10,5 assumes a comma decimal separator.
        Assert.StartsWith("Importação em ", lns.Rows(0)("descr"))
        Assert.Equal("A1 Artigo 1 W1 2 10,5 5", String.Join(" ", lns.Rows(1).ItemArray))
        ' This row gives only a supplier reference; REF-B for F1 resolves to A2 through
        ' refsfornecedor.
        Assert.Equal("A2 Artigo 2 W1 3 4 0", String.Join(" ", lns.Rows(2).ItemArray))
    End Sub

    <Fact>
    Public Sub Taltevik_AnUnknownArticleIsReported()
        Dim dp As IDataProvider = Taltevik("Erros")

        Dim doc As IsiDocComercial = Importa(dp, dp.DocumentosParaImportar.Rows(0)("Id"))
        dp.ConnectionsClose()

        ' An article code ZZ that is absent from artigos stops the import. The message carries the
        ' file line number, and no header is saved.
        Assert.Equal("Código artigo (RSTaltevik) <ZZ> não existe. Na linha <1> do ficheiro a importar.", doc.Res.Mensagem)
        Assert.Equal(0, Query("select 1 from gc_cab").Rows.Count)
    End Sub

    <Fact>
    Public Sub Pelletra_ImportsTheCountWithLotsAndTheirExpiryAndArticlesWithout()
        ' Column names for article, quantity, price, warehouse, lot, supplier lot and expiry come
        ' first. Then come type INV, series 1, the code ARM used as both third party and sector,
        ' and the document date 31-12-2026, which is stored as 2026-12-31.
        Dim dp As IDataProvider = Abre(Importer.CustumerProviders.PelletraIAB, "DataSource=" & Livro("pelletra.xlsx"), "Book=Book",
            "ExtraParam01=Artigo", "ExtraParam02=Qtd", "ExtraParam03=Preco", "ExtraParam04=Armazem", "ExtraParam05=Lote",
            "ExtraParam06=LoteF", "ExtraParam07=Validade", "ExtraParam08=INV", "ExtraParam09=1", "ExtraParam10=ARM", "ExtraParam11=31-12-2026")

        Dim doc As IsiDocComercial = Importa(dp, dp.DocumentosParaImportar.Rows(0)("Id"))
        dp.ConnectionsClose()

        Assert.True(Sucesso(doc.Res), doc.Res.Mensagem)
        Assert.Equal(1, Query("select 1 from gc_cab where tpdoc = 'INV' and data = '2026-12-31' and terceiro = 'ARM' and sector = 'ARM'").Rows.Count)
        ' The left join keeps lines without lots. Their three lot columns join as empty strings,
        ' which gives the trailing spaces in the last two expected rows. Y1 appears once for each
        ' warehouse.
        Dim lns As DataTable = Query("select l.artigo, l.armazem, l.quant, l.prunit, t.codlote, t.vosslote, t.datavalidade from gc_lin l " &
                                     "left join gc_lin_lotes t on t.tpdocum = l.tpdocum and t.nnumdoc = l.nnumdoc and t.numlinha = l.numlinha order by l.numlinha")
        Assert.Equal({"X1 W1 5 2,5 L1 LF1 31-01-2027", "Y1 W1 3 7 LY1 LFY1 28-02-2027", "Y1 W2 4 7 LY2 LFY2 31-03-2027",
                      "Y1 W3 2 7   ", "Z1 W1 6 1,5   "},
                     lns.Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray)).ToArray())
    End Sub

    <Fact>
    Public Sub Daltanor_ImportsEachOrderWithItsNumberAndWritesTheExtensions()
        ' ECL orders in the workbook become FT series 1 in sector LOJA. The workbook's third
        ' document matches no equivalence.
        Dim dp As IDataProvider = Abre(Importer.CustumerProviders.DaltanorEncFromPrimavera, "DataSource=" & Livro("daltanor.xlsx"),
                                       "DocumentosEquivalencias=", "DocumentosEquivalencias=ECL,,,S;FT,1,LOJA,S,N")

        ' Every listed document is imported in listing order, including the one that is expected
        ' to fail.
        Dim docs As List(Of IsiDocComercial) = (From r As DataRow In dp.DocumentosParaImportar.Rows Select Importa(dp, r("Id"))).ToList()
        dp.ConnectionsClose()

        Assert.Equal(3, docs.Count)
        Assert.True(Sucesso(docs(0).Res), docs(0).Res.Mensagem)
        Assert.True(Sucesso(docs(1).Res), docs(1).Res.Mensagem)
        Assert.Equal("Documento com ID 3 não tem documento de equivalência. Não foi processado.", docs(2).Res.Mensagem)
        ' Numbers 15 and 16 come from the workbook, and the original reference goes into
        ' vossonodoc as ECL-15. Seller and tax number come from client C1. The date text depends
        ' on the current culture.
        Dim cab As DataTable = Query("select nnumdoc, data, vossonodoc, vendedor, ncontrib from gc_cab where tpdoc = 'FT' order by nnumdoc")
        Assert.Equal({"15 05/03/2026 00:00:00 ECL-15 V1 501", "16 06/03/2026 00:00:00 ECL-16 V1 501"},
                     cab.Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray)).ToArray())
        Assert.Equal(4, Query("select 1 from gc_lin where tpdocum = 'FT'").Rows.Count)
        ' Each imported header gets an extension row, with an empty contramarca for 16, and each
        ' line records the ECL line it came from.
        Assert.Equal({"15 CM-15", "16 "}, Query("select nnumdoc, contramarca from daltanor_cab_ext order by nnumdoc").Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray)).ToArray())
        Assert.Equal({"15 1 ECL 15 1", "15 2 ECL 15 2", "16 1 ECL 16 1", "16 2 ECL 16 2"},
                     Query("select nnumdoc, numlinha, tipodocorigem, numdocorigem, numlinhaorigem from daltanor_lin_ext order by nnumdoc, numlinha").Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray)).ToArray())
    End Sub

    <Fact>
    Public Sub Daltanor_And_MeldenoControl_AMissingWorkbookIsAnError()
        ' Opening succeeds without the workbook; the missing file only surfaces when the document
        ' list is read. Connections are closed for each provider in turn.
        For Each tipo As Importer.CustumerProviders In {Importer.CustumerProviders.DaltanorEncFromPrimavera, Importer.CustumerProviders.MeldenoControl}
            Dim dp As IDataProvider = Abre(tipo, "DataSource=" & Livro("nada.xlsx"))
            Assert.Throws(Of FileNotFoundException)(Function() dp.DocumentosParaImportar)
            dp.ConnectionsClose()
        Next
    End Sub

    ''' <summary>The delivery VFC 101 of supplier 42 spans two rows of the sheet.</summary>
    <Fact>
    Public Sub MeldenoControl_ImportsADeliveryWithTheCorrectionLineTheLotAndTheFreeFields()
        ' AZ is the article in the sheet and ACERTO is the correction article named by
        ' ExtraParam03. ExtraParam01 gives type and series VFC 1, and ExtraParam02 gives sector
        ' LAGAR.
        Exec("insert into artigos (codigo, nome) values ('AZ', 'Azeitona'), ('ACERTO', 'Acerto')")
        Dim dp As IDataProvider = Abre(Importer.CustumerProviders.MeldenoControl, "DataSource=" & Livro("meldeno.xlsx"),
                                       "ExtraParam01=VFC,1", "ExtraParam02=LAGAR", "ExtraParam03=ACERTO")

        Dim docs As IsiDocComercial() = (From r As DataRow In dp.DocumentosParaImportar.Rows Select Importa(dp, r("Id"))).ToArray()
        dp.ConnectionsClose()

        ' The two sheet rows of delivery 101 must form one document, and supplier 42 is written as
        ' 00042.
        Dim doc As IsiDocComercial = Assert.Single(docs)
        Assert.True(Sucesso(doc.Res), doc.Res.Mensagem)
        Assert.Equal(1, Query("select 1 from gc_cab where tpdoc = 'VFC' and nnumdoc = 101 and data = '2026-03-05' and terceiro = '00042' and sector = 'LAGAR'").Rows.Count)
        Dim lns As DataTable = Query("select artigo, armazem, unidade, quant, prunit from gc_lin where tpdocum = 'VFC' order by numlinha")
        Assert.Equal("AZ 001 KG 300 0,033", String.Join(" ", lns.Rows(0).ItemArray))
        Assert.Equal("ACERTO", lns.Rows(1)("artigo"))
        ' The correction line prices the difference: 300 × 0.033 = 9.9, plus its price, makes 10.
        Assert.Equal(10.0, 300 * 0.033 + CDbl(lns.Rows(1)("prunit")), 6)
        Assert.Equal("AZ 001 KG 100 0,05", String.Join(" ", lns.Rows(2).ItemArray))
        Assert.Equal(1, Query("select 1 from gc_lin_lotes where tpdocum = 'VFC' and numlinha = 1 and codlote = '0,3' and vosslote = '45,5' and quantidade = 300").Rows.Count)
        Assert.Equal(1, Query("select 1 from gc_cab_cplivres where tipodoc = 'VFC' and ndoc = 101 and cl01 = '0,3' and cl02 = '45,5'").Rows.Count)
    End Sub

End Class
