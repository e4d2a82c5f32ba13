Imports System.IO
Imports elveVo
Imports lanreTo
Imports Xunit

''' <summary>The providers that read Excel workbooks (tests/data) through XclDataReader.</summary>
Public Class ExcelTests

    Public Sub New()
        Prepare()
        Exec("insert into artigos (codigo, nome) values ('A1', 'Artigo 1'), ('A2', 'Artigo 2'), ('X1', 'Parafuso'), ('Y1', 'Porca')")
        Exec("insert into refsfornecedor (fornecedor, referencia, artigo) values ('F1', 'REF-B', 'A2')")
        Exec("insert into series (tipodoc, serie) values ('VFA', 1), ('INV', 1)")
    End Sub

    Private Shared Function Livro(nome As String) As String
        Return Path.Combine(Root, "tests", "data", nome)
    End Function

    Private Shared Function Abre(dp As IDataProvider, livro As String, folha As String) As IDataProvider
        Liga(dp)
        dp.DataSource = livro
        dp.Book = folha
        Assert.True(Sucesso(dp.ConnectionsOpen()))
        Return dp
    End Function

    Private Shared Function Taltevik(folha As String) As IDataProvider
        Dim dp As New DTRSTaltevikCompras With {.ExtraParam01 = "Codigo", .ExtraParam02 = "RefFornecedor", .ExtraParam03 = "Qtd",
            .ExtraParam04 = "Preco", .ExtraParam05 = "Desc", .ExtraParam06 = "VFA", .ExtraParam07 = "1", .ExtraParam08 = "COMPRAS",
            .ExtraParam09 = "F1", .ExtraParam10 = "<NOVO>", .ExtraParam11 = "W1"}
        Return Abre(dp, Livro("taltevik.xlsx"), folha)
    End Function

    <Fact>
    Public Sub Taltevik_ImportsRowsByCodeAndBySupplierReferenceIntoANewPurchase()
        Dim dp As IDataProvider = Taltevik("Book")

        Dim doc As IsiDocComercial = Importa(dp, dp.DocumentosParaImportar.Rows(0)("Id"))
        dp.ConnectionsClose()

        Assert.True(Sucesso(doc.Res), doc.Res.Mensagem)
        Assert.Equal(1, Query("select 1 from gc_cab where tpdoc = 'VFA' and nnumdoc = 1 and terceiro = 'F1' and sector = 'COMPRAS'").Rows.Count)
        Dim lns As DataTable = Query("select artigo, descr, armazem, quant, prunit, txdesc from gc_lin where tpdocum = 'VFA' order by numlinha")
        Assert.Equal(3, lns.Rows.Count)
        Assert.StartsWith("Importação em ", lns.Rows(0)("descr"))
        Assert.Equal("A1 Artigo 1 W1 2 10,5 5", String.Join(" ", lns.Rows(1).ItemArray))
        Assert.Equal("A2 Artigo 2 W1 3 4 0", String.Join(" ", lns.Rows(2).ItemArray))
    End Sub

    <Fact>
    Public Sub Taltevik_AnUnknownArticleIsReported()
        Dim dp As IDataProvider = Taltevik("Erros")

        Dim doc As IsiDocComercial = Importa(dp, dp.DocumentosParaImportar.Rows(0)("Id"))
        dp.ConnectionsClose()

        Assert.Equal("Código artigo (RSTaltevik) <ZZ> não existe. Na linha <1> do ficheiro a importar.", doc.Res.Mensagem)
        Assert.Equal(0, Query("select 1 from gc_cab").Rows.Count)
    End Sub

    <Fact>
    Public Sub Pelletra_ImportsTheCountWithLotsAndTheirExpiry()
        Dim dp As New DTPelletraInventario With {.ExtraParam01 = "Artigo", .ExtraParam02 = "Qtd", .ExtraParam03 = "Preco",
            .ExtraParam04 = "Armazem", .ExtraParam05 = "Lote", .ExtraParam06 = "LoteF", .ExtraParam07 = "Validade",
            .ExtraParam08 = "INV", .ExtraParam09 = "1", .ExtraParam10 = "ARM", .ExtraParam11 = "31-12-2026"}
        Abre(dp, Livro("pelletra.xlsx"), "Book")

        Dim doc As IsiDocComercial = Importa(dp, dp.DocumentosParaImportar.Rows(0)("Id"))
        dp.ConnectionsClose()

        Assert.True(Sucesso(doc.Res), doc.Res.Mensagem)
        Assert.Equal(1, Query("select 1 from gc_cab where tpdoc = 'INV' and data = '2026-12-31' and terceiro = 'ARM' and sector = 'ARM'").Rows.Count)
        Dim lns As DataTable = Query("select l.artigo, l.armazem, l.quant, l.prunit, t.codlote, t.vosslote, t.datavalidade from gc_lin l " &
                                     "join gc_lin_lotes t on t.tpdocum = l.tpdocum and t.nnumdoc = l.nnumdoc and t.numlinha = l.numlinha order by l.numlinha")
        Assert.Equal({"X1 W1 5 2,5 L1 LF1 31-01-2027", "Y1 W1 3 7 LY1 LFY1 28-02-2027", "Y1 W2 4 7 LY2 LFY2 31-03-2027"},
                     lns.Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray)).ToArray())
    End Sub

End Class
