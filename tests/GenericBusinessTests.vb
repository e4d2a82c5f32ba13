Imports elveVo
Imports Exemplo.Program
Imports isiXGCOCore2017
Imports lanreTo
Imports Xunit

''' <summary>The two providers that turn terminal readings into ERP documents.</summary>
Public Class GenericBusinessTests

    ''' <summary>
    ''' Seeds articles A1 and A2 with prices, client C1 with seller V1 and tax number 501, and the
    ''' FT, GT and ECL series the providers write to.
    ''' </summary>
    Public Sub New()
        Prepare()
        Exec("insert into artigos (codigo, nome, preco, iva) values ('A1', 'Artigo 1', 10, 23), ('A2', 'Artigo 2', 20, 23)")
        Exec("insert into clientes (codigo, nome, vendedor, ncontrib) values ('C1', 'Cliente 1', 'V1', '501')")
        Exec("insert into series (tipodoc, serie) values ('FT', 1), ('GT', 1), ('ECL', 1)")
    End Sub

    ''' <summary>One reading of batch T1 at the given sync time; extra columns as name/value pairs.</summary>
    Private Shared Sub Leitura(sync As String, artigo As String, quantidade As Double, ParamArray extra As Object())
        ' Default columns of a reading. The values follow in the same order: terminal T1, the sync
        ' time, movement S, third-party type 2, client C1, the article, its quantity and warehouse
        ' W1.
        Dim colunas As String = "terminal, datasync, tipomov, tpterc, terceiro, artigo, quantidade, armazem"
        Dim valores As New List(Of Object) From {"T1", CDate(sync), "S", 2, "C1", artigo, quantidade, "W1"}
        ' Extra arguments come in name/value pairs. A name already among the columns replaces that
        ' value by position, so "tipomov", "E" sets index 2; any other name is appended together
        ' with its value.
        For i As Integer = 0 To extra.Length - 1 Step 2
            Dim coluna As String = extra(i)
            If colunas.Contains(coluna) Then
                valores(Array.IndexOf(colunas.Split(","c).Select(Function(c) c.Trim()).ToArray(), coluna)) = extra(i + 1)
            Else
                colunas &= ", " & coluna
                valores.Add(extra(i + 1))
            End If
        Next
        ' Values are bound as @p0, @p1, ... in column order, so "ctrlstock", -1, "stockarm", 3
        ' gives an insert with ten parameters.
        Exec("insert into leituras (" & colunas & ") values (" & String.Join(", ", valores.Select(Function(v, i) "@p" & i)) & ")", valores.ToArray())
    End Sub

    ''' <summary>An order ECL 1/1 of this year: line 1 of A1, 5 at 7.5, with the free field CL01.</summary>
    Private Shared Sub Encomenda()
        ' Writes order ECL 1/1 for C1 and a free-field row for it in the current year, which is
        ' the year Original refers to.
        Grava("ECL", 2, "C1", LinhaDe("A1", "W1", 5, 7.5))
        Exec("insert into gc_cab_cplivres (tipodoc, serie, ndoc, ano, cl01) values ('ECL', 1, 1, @p0, 'Obra 7')", Today.Year)
    End Sub

    Private Shared Function Original() As Object()
        Return {"docorigtipo", "ECL", "docorigserie", 1, "docorignumero", 1, "docorigano", Today.Year, "numerolinha", 1}
    End Function

    Private Shared Function Estado() As Integer
        ' Highest import status over all readings. The tests read 0 for a batch not imported or
        ' put back, 1 after a failed cancel and 2 after a successful import.
        Return Query("select max(estadoimportacao) from leituras").Rows(0)(0)
    End Function

    Private Shared Function Vendas() As IDataProvider
        ' Under these equivalences, readings without an original become FT series 1 in sector
        ' LOJA, and readings whose original is an ECL become GT series 1. Movement E matches
        ' neither, as the test without equivalence shows.
        Return Abre(Importer.CustumerProviders.GenericVendasBusiness, "DocumentosEquivalencias=",
                    "DocumentosEquivalencias=,,,S;FT,1,LOJA,S", "DocumentosEquivalencias=ECL,1,,S;GT,1,LOJA,N")
    End Function

    Private Shared Function Mobile() As IDataProvider
        ' W9 is the warehouse that a reading without one ends up in, as the Mobile import test
        ' shows.
        Return Abre(Importer.CustumerProviders.MobileBusiness, "ExtraParam03=W9", "ExtraParam05=M5", "ExtraParam06=S")
    End Function

    Private Shared Function ImportaUnico(dp As IDataProvider) As IsiDocComercial
        ' Readings that share terminal and sync time form a single batch, so each test's readings
        ' must list exactly one.
        Dim lista As DataTable = dp.DocumentosParaImportar
        Assert.Equal(1, lista.Rows.Count)
        Return Importa(dp, lista.Rows(0)("Id"))
    End Function

    <Fact>
    Public Sub Vendas_ImportsABatchIntoTheEquivalencesDocument()
        Leitura("2026-03-15 10:00", "A1", 2)
        Leitura("2026-03-15 10:00", "A2", 1)
        Dim dp As IDataProvider = Vendas()

        Dim doc As IsiDocComercial = ImportaUnico(dp)

        Assert.True(Sucesso(doc.Res), doc.Res.Mensagem)
        Assert.Equal(1, Query("select 1 from gc_cab where tpdoc = 'FT' and serie = 1 and nnumdoc = 1 and sector = 'LOJA' and vendedor = 'V1' and finalizado").Rows.Count)
        Assert.Equal(2, Query("select 1 from gc_lin where tpdocum = 'FT' and nnumdoc = 1 and prunit > 0").Rows.Count)
        ' Status 2 marks the readings as imported, and the batch drops out of the list.
        Assert.Equal(2, Estado())
        Assert.Equal(0, dp.DocumentosParaImportar.Rows.Count)
        dp.ConnectionsClose()
    End Sub

    <Fact>
    Public Sub Vendas_ABatchWithAnOriginalTakesItsPricesAndFreeFields()
        Encomenda()
        ' The original ECL 1/1 makes the equivalences choose GT. The line takes the order's price
        ' of 7.5 instead of A1's 10, and the order's free field is carried over.
        Leitura("2026-03-15 10:00", "A1", 2, Original())
        Dim dp As IDataProvider = Vendas()

        Dim doc As IsiDocComercial = ImportaUnico(dp)

        Assert.True(Sucesso(doc.Res), doc.Res.Mensagem)
        Assert.Equal("GT", doc.Header.TipoDocumento)
        Assert.Equal(1, Query("select 1 from gc_lin where tpdocum = 'GT' and artigo = 'A1' and quant = 2 and prunit = 7.5").Rows.Count)
        Assert.Equal(1, Query("select 1 from gc_cab_cplivres where tipodoc = 'GT' and ndoc = 1 and cl01 = 'Obra 7'").Rows.Count)
        dp.ConnectionsClose()
    End Sub

    <Fact>
    Public Sub Vendas_StockShortageIsReportedAndCancellingPutsTheBatchBack()
        ' Stock control is on, with 3 in stock for a quantity of 5, so the import fails.
        Leitura("2026-03-15 10:00", "A1", 5, "ctrlstock", -1, "stockarm", 3)
        Dim dp As IDataProvider = Vendas()

        Dim doc As IsiDocComercial = ImportaUnico(dp)

        Assert.False(Sucesso(doc.Res))
        Assert.StartsWith("Não existe quantidade suficiente no armazém para os artigos:", doc.Res.Mensagem)
        Assert.Contains("A1 necessita de 5 existem 3 no armazem W1", doc.Res.Mensagem)
        ' After the failure the batch is cancelled: its status is back to 0, it is listed again
        ' and no header is left.
        Assert.Equal(0, Estado())
        Assert.Equal(1, dp.DocumentosParaImportar.Rows.Count)
        Assert.Equal(0, Query("select 1 from gc_cab").Rows.Count)
        dp.ConnectionsClose()
    End Sub

    <Fact>
    Public Sub Vendas_ABatchWithoutEquivalenceIsNotImported()
        ' Movement E replaces the default S and has no equivalence.
        Leitura("2026-03-15 10:00", "A1", 1, "tipomov", "E")
        Dim dp As IDataProvider = Vendas()

        Dim lista As DataTable = dp.DocumentosParaImportar
        Dim doc As IsiDocComercial = Importa(dp, lista.Rows(0)("Id"))

        ' The message names the batch Id as it was listed.
        Assert.Equal(String.Format("Documento com ID {0} não tem documento de equivalência. Não foi processado.", lista.Rows(0)("Id")), doc.Res.Mensagem)
        Assert.Equal(0, Query("select 1 from gc_cab").Rows.Count)
        Assert.Equal(0, Estado())
        dp.ConnectionsClose()
    End Sub

    <Fact>
    Public Sub Mobile_ImportsABatchIntoTheDocumentTheReadingsName()
        ' Each reading carries its destination type, series, sector and finalisation, instead of
        ' these coming from equivalences.
        Dim destino As Object() = {"dest_tpdoc", "FT", "dest_serie", 1, "dest_sector", "LOJA", "dest_finaliza", "S"}
        ' This reading has no warehouse and names A2 as its associated article, which yields an
        ' extra A2 line. Both of these lines take W9, while the second reading's A2 keeps W1.
        Leitura("2026-03-15 10:00", "A1", 2, destino.Concat({"armazem", Nothing, "artassoc", "A2"}).ToArray())
        Leitura("2026-03-15 10:00", "A2", 1, destino)
        Dim dp As IDataProvider = Mobile()

        Dim doc As IsiDocComercial = ImportaUnico(dp)

        Assert.True(Sucesso(doc.Res), doc.Res.Mensagem)
        Assert.Equal(1, Query("select 1 from gc_cab where tpdoc = 'FT' and nnumdoc = 1 and sector = 'LOJA' and finalizado").Rows.Count)
        Dim lns As DataTable = Query("select artigo, armazem, quant from gc_lin where tpdocum = 'FT' order by numlinha")
        Assert.Equal({"A1", "A2", "A2"}, lns.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("artigo"))).ToArray())
        Assert.Equal({"W9", "W9", "W1"}, lns.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("armazem"))).ToArray())
        Assert.Equal(2, Estado())
        dp.ConnectionsClose()
    End Sub

    <Fact>
    Public Sub Mobile_ABatchWithAnOriginalTakesItsPricesAndFreeFields()
        Encomenda()
        ' The reading names the destination GT alongside its original.
        Leitura("2026-03-15 10:00", "A1", 2, Original().Concat({"dest_tpdoc", "GT", "dest_serie", 1}).ToArray())
        Dim dp As IDataProvider = Mobile()

        Dim doc As IsiDocComercial = ImportaUnico(dp)

        Assert.True(Sucesso(doc.Res), doc.Res.Mensagem)
        Assert.Equal(1, Query("select 1 from gc_lin where tpdocum = 'GT' and artigo = 'A1' and prunit = 7.5").Rows.Count)
        Assert.Equal(1, Query("select 1 from gc_cab_cplivres where tipodoc = 'GT' and cl01 = 'Obra 7'").Rows.Count)
        dp.ConnectionsClose()
    End Sub

    <Fact>
    Public Sub Mobile_StockShortageOfAStockOutputTypeIsReportedAndCancelled()
        ' The FT row in tiposdoc with tpfstc 2 is set before the reading. With it, the shortage of
        ' 5 against 3 is reported and the batch is put back to status 0.
        Exec("insert into tiposdoc (codigo, tpfstc) values ('FT', 2)")
        Leitura("2026-03-15 10:00", "A1", 5, "ctrlstock", -1, "stockarm", 3, "dest_tpdoc", "FT", "dest_serie", 1)
        Dim dp As IDataProvider = Mobile()

        Dim doc As IsiDocComercial = ImportaUnico(dp)

        Assert.False(Sucesso(doc.Res))
        Assert.Contains("A1 necessita de 5 existem 3 no armazem W1", doc.Res.Mensagem)
        Assert.Equal(0, Estado())
        dp.ConnectionsClose()
    End Sub

    ''' <summary>
    ''' Each provider imports a batch into FT 1/1, then cancels it while the database refuses the
    ''' delete: the failure is returned and the batch is not listed again. A batch whose document
    ''' could not be saved is listed again after its cancel, whose delete finds no document.
    ''' </summary>
    <Fact>
    Public Sub Vendas_And_Mobile_ACancelWhoseDeleteFailsKeepsTheBatchOut()
        ' FT is registered here with tpfstc 0. The single reading names FT 1 as the destination
        ' for Mobile, while Vendas reaches FT through its equivalences.
        Exec("insert into tiposdoc (codigo, tpfstc) values ('FT', 0)")
        Leitura("2026-03-15 10:00", "A1", 2, "dest_tpdoc", "FT", "dest_serie", 1)
        ' Both providers run against the same reading, so each iteration has to leave the tables
        ' and statuses as it found them.
        For Each abre As Func(Of IDataProvider) In New Func(Of IDataProvider)() {AddressOf Vendas, AddressOf Mobile}
            Dim dp As IDataProvider = abre()
            ' AteImportar stops after DocumentoImportar, which leaves the saved FT 1 for the
            ' cancel below.
            Dim doc As IsiDocComercial = AteImportar(dp, dp.DocumentosParaImportar.Rows(0)("Id"))
            Assert.Equal(1L, doc.Header.NossoNoDocumento)

            Dim res As Result = Nothing
            ' Recusa makes the database refuse deletes on FT while the cancel runs.
            Recusa("delete", "FT", Sub() res = dp.DocumentoCancelarProcessamento(doc))

            Assert.False(Sucesso(res))
            Assert.Contains("documento fechado", res.Mensagem)
            ' The failed cancel leaves status 1, which keeps the batch out of the list.
            Assert.Equal(1, Estado())
            Assert.Equal(0, dp.DocumentosParaImportar.Rows.Count)
            ' Clearing the documents and resetting the statuses lets the batch be listed again.
            Exec("delete from gc_lin; delete from gc_cab; update leituras set estadoimportacao = 0")

            ' With inserts refused the document cannot be saved, and the cancel that follows finds
            ' nothing to delete. The batch therefore returns to status 0, ready for the next
            ' provider.
            Recusa("insert", "FT", Sub() doc = Importa(dp, dp.DocumentosParaImportar.Rows(0)("Id")))

            Assert.Contains("documento fechado", doc.Res.Mensagem)
            Assert.Equal(0, Estado())
            dp.ConnectionsClose()
        Next
    End Sub

End Class
