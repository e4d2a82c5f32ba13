Imports System.IO
Imports elveVo
Imports Exemplo.Program
Imports lanreTo
Imports Xunit

''' <summary>The providers that import Quavivo text files against an ERP order.</summary>
Public Class QuavivoTests

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own empty temporary folder,
    ''' and files from one test never reach another.
    ''' </summary>
    Private ReadOnly mPasta As String = Pasta()

    Public Sub New()
        Prepare()
        ' C0 and F0 are the base third parties passed as ExtraParam02. C1/F1 and C2/F2 carry the
        ' NIFs 501 and 503 that the files also carry.
        Exec("insert into clientes (codigo, nome, ncontrib) values ('C0', 'Cliente base', ''), ('C1', 'Cliente 1', '501'), ('C2', 'Cliente 2', '503')")
        Exec("insert into fornecedores (codigo, nome, ncontrib) values ('F0', 'Fornecedor base', ''), ('F1', 'Fornecedor 1', '501'), ('F2', 'Fornecedor 2', '503')")
        ' A0 is the base article passed as ExtraParam01. A1 and A2 are the articles on the orders.
        Exec("insert into artigos (codigo, nome) values ('A0', 'Artigo base'), ('A1', 'Artigo 1'), ('A2', 'Artigo 2')")
        ' Stock of 100 in W1 for each ordered article.
        Exec("insert into stocks (artigo, armazem, quantidade) values ('A1', 'W1', 100), ('A2', 'W1', 100)")
        Exec("insert into caltavo_localizacoes (local) values ('')")
        ' Series 1 exists for the order type and for both target types, FT and VFA.
        Exec("insert into series (tipodoc, serie) values ('ENC', 1), ('FT', 1), ('VFA', 1)")
    End Sub

    ''' <summary>The file for order ENC 1/numero: the third party (A), the origin type (T) and one line (P).</summary>
    Private Sub Ficheiro(numero As Integer, terceiro As String, nif As String, artigo As String, quantidade As Integer)
        ' Each field is wrapped in double quotes and the fields are joined by commas, so {"T",
        ' "ENC"} becomes "T","ENC".
        Dim campos As Func(Of String(), String) = Function(c) """" & String.Join(""",""", c) & """"
        ' The name is XENC01, then the order number padded to six digits, then the current year
        ' and .TXT. Order 1 gives XENC01000001 followed by the year, which is the name the
        ' put-back test expects to remain.
        File.WriteAllLines(Path.Combine(mPasta, "XENC01" & numero.ToString("000000") & Today.Year & ".TXT"), {
            campos({"A", "Nome", "", "", "Rua", "4000", "Porto", "PT", "", terceiro, "", "", "", "", nif}),
            campos({"T", "ENC"}),
            campos({"P", "", "", "", artigo, "Descrição", "", "", "", "", "", "UN", "", "3", "0", "", quantidade.ToString()})})
    End Sub

    ''' <summary>
    ''' Every file in the folder in one run, in name order, with ExtraParam01 the base article and
    ''' ExtraParam02 the base third party.
    ''' </summary>
    Private Function ImportaTodos(tipo As Importer.CustumerProviders, baseTerceiro As String, equivalencia As String) As IsiDocComercial()
        ' ExtraParam03 is W9, yet the sales test expects its line in W1, the warehouse of the
        ' order line.
        Return Driver.ImportaTodos(Abre(tipo, "DataSource=" & mPasta, "InitialCatalog=*.TXT", "ExtraParam01=A0",
                                        "ExtraParam02=" & baseTerceiro, "ExtraParam03=W9", "DocumentosEquivalencias=" & equivalencia))
    End Function

    ''' <summary>
    ''' Orders ENC 1/1 for t1 (10 A1 at 4; NIF 501, salesman V1, 5% header discount) and ENC 1/2 for
    ''' t2 (5 A2 at 7; NIF 503, salesman V2), a file against each (6 A1, 5 A2), all in one run.
    ''' </summary>
    Private Function DuasEncomendas(tipo As Importer.CustumerProviders, tipoTerceiro As Integer, t1 As String, t2 As String,
                                    baseTerceiro As String, equivalencia As String) As IsiDocComercial()
        ' Order 1 is 10 A1 at 4 and order 2 is 5 A2 at 7. These are the quantities the sales test
        ' expects to be reduced.
        Grava("ENC", tipoTerceiro, t1, LinhaDe("A1", "W1", 10, 4))
        Grava("ENC", tipoTerceiro, t2, LinhaDe("A2", "W1", 5, 7))
        ' These fields are set directly after saving so the tests can check they are copied from
        ' the order to the new document. Order 2 keeps a header discount of 0.
        Exec("update gc_cab set ncontrib = '501', vendedor = 'V1', descontocab = 5 where tpdoc = 'ENC' and nnumdoc = 1")
        Exec("update gc_cab set ncontrib = '503', vendedor = 'V2' where tpdoc = 'ENC' and nnumdoc = 2")
        Ficheiro(1, t1, "501", "A1", 6)
        Ficheiro(2, t2, "503", "A2", 5)
        ' Both files go through one run, and each result must be a success, with its message shown
        ' if it is not.
        Dim docs As IsiDocComercial() = ImportaTodos(tipo, baseTerceiro, equivalencia)
        Assert.All(docs, Sub(d) Assert.True(Sucesso(d.Res), d.Res.Mensagem))
        Return docs
    End Function

    ''' <summary>The documents of the type, in number order, as "type third-party NIF salesman discount".</summary>
    Private Function Cabecalhos(tpdoc As String) As String()
        ' ItemArray is joined with spaces, so a row becomes, for example, "2 C1 501 V1 5".
        Return Query("select tipoterceiro, terceiro, ncontrib, vendedor, descontocab from gc_cab where tpdoc = @p0 order by nnumdoc", tpdoc) _
            .Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray)).ToArray()
    End Function

    <Fact>
    Public Sub Vendas_EachFileMakesASaleForItsCustomerFromItsOwnOrderAndLowersIt()
        ' Third-party type 2 is the customer side. The equivalence maps ENC orders with S to FT
        ' series 1 in sector LOJA.
        DuasEncomendas(Importer.CustumerProviders.QuavivoVendas, 2, "C1", "C2", "C0", "ENC,,,S;FT,1,LOJA,S,N,N")

        Assert.Equal({"2 C1 501 V1 5", "2 C2 503 V2 0"}, Cabecalhos("FT"))
        Assert.Equal(2, Query("select 1 from gc_cab where tpdoc = 'FT' and sector = 'LOJA'").Rows.Count)
        Assert.Equal(1, Query("select 1 from gc_lin where tpdocum = 'FT' and artigo = 'A1' and quant = 6 and prunit = 4 and armazem = 'W1'").Rows.Count)
        ' Order lines drop by the quantity sold: 10 − 6 = 4 for ENC 1/1, and 5 − 5 = 0 for ENC
        ' 1/2.
        Assert.Equal({4.0, 0.0}, Query("select quant from gc_lin where tpdocum = 'ENC' order by nnumdoc").Rows.Cast(Of DataRow).Select(Function(r) CDbl(r(0))).ToArray())
        ' The table was truncated and holds no starting row, so the 6 units of A1 sold are
        ' expected to show as −6.
        Assert.Equal(-6.0, Query("select quantidade from caltavo_local_exist where artigo = 'A1' and armazem = 'W1'").Rows(0)(0))
        ' Every imported file is expected to be renamed with the _BAK suffix.
        Assert.All(Ficheiros(mPasta), Sub(f) Assert.EndsWith("_BAK", f))
    End Sub

    <Fact>
    Public Sub Compras_EachFileMakesAPurchaseForItsSupplierFromItsOwnOrder()
        ' Third-party type 1 is the supplier side, with the C direction mapping ENC to VFA.
        DuasEncomendas(Importer.CustumerProviders.QuavivoCompras, 1, "F1", "F2", "F0", "ENC,,,C;VFA,1,,S,N,N")

        Assert.Equal({"1 F1 501 V1 5", "1 F2 503 V2 0"}, Cabecalhos("VFA"))
        Assert.Equal(1, Query("select 1 from gc_lin where tpdocum = 'VFA' and artigo = 'A2' and quant = 5 and prunit = 7").Rows.Count)
        ' ENC 1/1 only had 6 of its 10 units bought and is expected at 0. ENC 1/2 had all 5 of 5
        ' bought and is expected at −1.
        Assert.Equal({0, -1}, Query("select convertido from gc_cab where tpdoc = 'ENC' order by nnumdoc").Rows.Cast(Of DataRow).Select(Function(r) CInt(r(0))).ToArray())
    End Sub

    <Fact>
    Public Sub Vendas_AnArticleNotOnTheOrderIsAnErrorAndTheFileIsPutBack()
        ' The order holds only A1, while the file asks for A2.
        Grava("ENC", 2, "C1", LinhaDe("A1", "W1", 10, 4))
        Ficheiro(1, "C1", "501", "A2", 1)

        Dim doc As IsiDocComercial = ImportaTodos(Importer.CustumerProviders.QuavivoVendas, "C0", "ENC,,,S;FT,1,LOJA,S,N,N")(0)

        ' The message counts the file's lines from 0.
        Assert.Equal("Artigo < A2 > indicado na linha 0, não existe no documento origem.", doc.Res.Mensagem)
        ' The failed file keeps its original name, with no _BAK suffix, so it can be picked up
        ' again.
        Assert.Equal({"XENC01000001" & Today.Year & ".TXT"}, Ficheiros(mPasta))
        Assert.Equal(0, Query("select 1 from gc_cab where tpdoc = 'FT'").Rows.Count)
    End Sub

End Class
