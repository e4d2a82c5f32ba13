Imports System.IO
Imports elveVo
Imports Exemplo.Program
Imports lanreTo
Imports Xunit

''' <summary>The two providers that turn Caltavo count files into ERP documents against an order.</summary>
Public Class CaltavoTests

    ''' <summary>
    ''' The folder the providers read count files from; every test ends by checking its file names
    ''' with Ficheiros, where a processed file carries _BAK and a failed or cancelled one keeps its
    ''' own name.
    ''' </summary>
    Private ReadOnly mPasta As String = Pasta()
    ''' <summary>
    ''' The name holds the current year, the same year the over-quantity test expects in the order's
    ''' key ENC-1-1-year.
    ''' </summary>
    Private ReadOnly mFicheiro As String = "XENC01000001" & Today.Year & ".TXT"

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this runs before every one. After Prepare it
    ''' adds the location 2T-08-01 that the good count lines name; NADA, used by the bad lines, is
    ''' never added. It also adds series 1 for the order type ENC and for the three types the
    ''' providers create.
    ''' </summary>
    Public Sub New()
        Prepare()
        Exec("insert into caltavo_localizacoes (local) values ('2T-08-01')")
        Exec("insert into series (tipodoc, serie) values ('ENC', 1), ('GT', 1), ('SCO', 1), ('EPA', 1)")
    End Sub

    ''' <summary>The count file for order ENC 1/1: a header, then barcode|our lot|their lot|roll|location|quantity.</summary>
    Private Sub Contagem(ParamArray linhas As String())
        File.WriteAllText(Path.Combine(mPasta, mFicheiro), "Cod|N_Lote|V_Lote|Rolo|Local|Quant" & vbCrLf & String.Join(vbCrLf, linhas) & vbCrLf)
    End Sub

    Private Function AbreNaPasta(tipo As Importer.CustumerProviders, ParamArray definicoes As String()) As IDataProvider
        ' The folder and the *.TXT pattern come first, then the test's own Property=Value
        ' settings.
        Return Abre(tipo, {"DataSource=" & mPasta, "InitialCatalog=*.TXT"}.Concat(definicoes).ToArray())
    End Function

    Private Function ImportaFicheiro(dp As IDataProvider) As IsiDocComercial
        ' Each caller writes exactly one count file, so the provider must list exactly one
        ' document.
        Dim lista As DataTable = dp.DocumentosParaImportar
        Assert.Equal(1, lista.Rows.Count)
        Dim doc As IsiDocComercial = Importa(dp, lista.Rows(0)("Id"))
        ' Closes the provider's connections before the test queries the database.
        dp.ConnectionsClose()
        Return doc
    End Function

    ''' <summary>
    ''' A second count file for the same order (the name's first letter is not read), listed after
    ''' mFicheiro, whose one line names a location that does not exist.
    ''' </summary>
    Private ReadOnly mFicheiroMau As String = "Y" & mFicheiro.Substring(1)

    ''' <summary>
    ''' Unlike Contagem, this takes one line and writes it to mFicheiroMau, beside the good file.
    ''' </summary>
    Private Sub ContagemMa(linha As String)
        File.WriteAllText(Path.Combine(mPasta, mFicheiroMau), "Cod|N_Lote|V_Lote|Rolo|Local|Quant" & vbCrLf & linha & vbCrLf)
    End Sub

    Private Function MateriaPrima() As IDataProvider
        ' ExtraParam01 is the third party the order is saved with (F1). ExtraParam02 begins with
        ' the type and series, GT 1, under which the tests look for the new document.
        Return AbreNaPasta(Importer.CustumerProviders.CaltaVoEncMateriaPrima, "ExtraParam01=F1", "ExtraParam02=GT,1,PROD,S,N")
    End Function

    ''' <summary>Order ENC 1/1 of 10 P1 at 4, and a count of 6 of them.</summary>
    Private Sub MateriaPrimaDados()
        Exec("insert into artigos (codigo, nome, preco) values ('P1', 'Fio', 1)")
        Exec("insert into codbarras (codbarras, artigo) values ('2280301', 'P1')")
        Exec("insert into stocks (artigo, armazem, quantidade) values ('P1', 'W1', 100)")
        Grava("ENC", 1, "F1", LinhaDe("P1", "W1", 10, 4))
        Contagem("2280301|USI_1510|VL|1|2T-08-01|6")
    End Sub

    ''' <summary>
    ''' Traced: the count of 6 against the order's 10 gives a GT line of 6 at the order's price of
    ''' 4, not the article's 1, with 6 in lot USI_1510. The order line is left with 10 − 6 = 4 and,
    ''' not fully served, stays unconverted (0). The stock for that lot, roll, location and
    ''' warehouse ends at −6, with a matching −6 movement. The file gains _BAK.
    ''' </summary>
    <Fact>
    Public Sub MateriaPrima_MakesTheDocumentFromTheOrderAndMovesTheLocationStock()
        MateriaPrimaDados()

        Dim doc As IsiDocComercial = ImportaFicheiro(MateriaPrima())

        Assert.True(Sucesso(doc.Res), doc.Res.Mensagem)
        Assert.Equal(1, Query("select 1 from gc_lin where tpdocum = 'GT' and artigo = 'P1' and quant = 6 and prunit = 4 and armazem = 'W1'").Rows.Count)
        Assert.Equal(1, Query("select 1 from gc_lin_lotes where tpdocum = 'GT' and codlote = 'USI_1510' and quantidade = 6").Rows.Count)
        Assert.Equal(4.0, Query("select quant from gc_lin where tpdocum = 'ENC'").Rows(0)(0))
        Assert.Equal(0, Query("select convertido from gc_cab where tpdoc = 'ENC'").Rows(0)(0))
        Assert.Equal(-6.0, Query("select quantidade from caltavo_local_exist where artigo = 'P1' and nossolote = 'USI_1510' and local = '2T-08-01' and rolo = '1' and armazem = 'W1'").Rows(0)(0))
        Assert.Equal(1, Query("select 1 from caltavo_local_movim where tpdoc = 'GT' and nnumdoc = 1 and numlinha = 2 and quantidade = -6").Rows.Count)
        Assert.Equal({mFicheiro & "_BAK"}, Ficheiros(mPasta))
    End Sub

    <Fact>
    Public Sub MateriaPrima_ABarcodeWithoutArticleIsAnErrorAndCancellingRenamesTheFileBack()
        Grava("ENC", 1, "F1")
        Contagem("999|L|VL|1|2T-08-01|6")

        Dim doc As IsiDocComercial = ImportaFicheiro(MateriaPrima())

        Assert.Equal("Código de Barras < 999 > sem artigo associado. Na linha 2 do ficheiro de Contagens", doc.Res.Mensagem)
        Assert.Equal({mFicheiro}, Ficheiros(mPasta))
        Assert.Equal(1, Query("select 1 from gc_cab").Rows.Count)
    End Sub

    ''' <summary>
    ''' The good file is imported first and reduces the order line from 10 to 4. The bad file then
    ''' fails on location NADA, and its cancel leaves that 4 in place rather than restoring 10. Only
    ''' the good file gains _BAK.
    ''' </summary>
    <Fact>
    Public Sub MateriaPrima_CancellingABadFileLeavesTheOrderAsTheGoodFileLeftIt()
        MateriaPrimaDados()
        ContagemMa("2280301|USI_1511|VL|1|NADA|3")

        Dim docs As IsiDocComercial() = ImportaTodos(MateriaPrima())

        Assert.True(Sucesso(docs(0).Res), docs(0).Res.Mensagem)
        Assert.Equal("O Local < NADA > indicado na linha 2 do ficheiro de Contagens, não existe.", docs(1).Res.Mensagem)
        Assert.Equal(4.0, Query("select quant from gc_lin where tpdocum = 'ENC'").Rows(0)(0))
        Assert.Equal({mFicheiro & "_BAK", mFicheiroMau}, Ficheiros(mPasta))
    End Sub

    ''' <summary>
    ''' Order ENC 1/1 for 3 PA (2 C1 and 0.5 C2 each, C2 in lots) and 2 PB (1 C1), and the count
    ''' that serves all of it.
    ''' </summary>
    Private Function ProducaoDados() As IDataProvider
        Exec("insert into artigos (codigo, nome, preco, custoteo, lotes) values ('PA', 'Peça A', 0, 0, false), ('PB', 'Peça B', 0, 0, false), " &
             "('C1', 'Chapa', 3, 3, false), ('C2', 'Cola', 10, 10, true)")
        Exec("insert into codbarras (codbarras, artigo) values ('222', 'PA'), ('333', 'PB')")
        Exec("insert into composicoes (artigo, componente, quantidade) values ('PA', 'C1', 2), ('PA', 'C2', 0.5), ('PB', 'C1', 1)")
        Exec("insert into stocks (artigo, armazem, quantidade) values ('C1', 'W2', 100), ('C2', 'W2', 100)")
        ' VELHO has the earlier entry date of the two C2 lots, and each lot holds 50.
        Exec("insert into lotes (artigo, codlote, vosslote, armazem, dataentrada, quantidade) values " &
             "('C2', 'NOVO', 'VN', 'W2', '2026-02-01', 50), ('C2', 'VELHO', 'VV', 'W2', '2026-01-01', 50)")
        ' The order has third party C9, and both lines are priced 0, so any price on the entry
        ' document must come from elsewhere.
        Grava("ENC", 2, "C9", LinhaDe("PA", "W1", 3, 0), LinhaDe("PB", "W1", 2, 0))
        Contagem("222|L1||1|2T-08-01|3", "333|L2||1|2T-08-01|2")
        Return AbreNaPasta(Importer.CustumerProviders.CaltaVoEncProducao, "ExtraParam01=W1", "ExtraParam02=W2",
                           "ExtraParam03=EPA,1,PROD,S,N", "ExtraParam04=SCO,1,PROD,S,N")
    End Function

    ''' <summary>
    ''' Traced: the consumption SCO takes C1 3 × 2 + 2 × 1 = 8 and C2 3 × 0.5 = 1.5, all from VELHO,
    ''' the older lot, though NOVO could serve it too. The EPA prices match the components' costs:
    ''' PA 2 × 3 + 0.5 × 10 = 11 and PB 1 × 3 = 3. Every order line drops to 0 and the order is
    ''' marked converted (−1). PA's location stock in W1 reaches 3, with one positive EPA movement
    ''' per product line.
    ''' </summary>
    <Fact>
    Public Sub Producao_MakesTheConsumptionAndTheEntryAndConvertsTheServedOrder()
        Dim doc As IsiDocComercial = ImportaFicheiro(ProducaoDados())

        Assert.True(Sucesso(doc.Res), doc.Res.Mensagem)
        Dim consumo As DataTable = Query("select artigo, quant, armazem from gc_lin where tpdocum = 'SCO' order by numlinha")
        Assert.Equal({"C1", "C2"}, consumo.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("artigo"))).ToArray())
        Assert.Equal({8.0, 1.5}, consumo.Rows.Cast(Of DataRow).Select(Function(r) CDbl(r("quant"))).ToArray())
        Assert.Equal(1, Query("select 1 from gc_lin_lotes where tpdocum = 'SCO' and artigo = 'C2' and codlote = 'VELHO' and quantidade = 1.5").Rows.Count)
        Assert.Equal(1, Query("select 1 from gc_lin where tpdocum = 'EPA' and artigo = 'PA' and quant = 3 and prunit = 11 and armazem = 'W1'").Rows.Count)
        Assert.Equal(1, Query("select 1 from gc_lin where tpdocum = 'EPA' and artigo = 'PB' and quant = 2 and prunit = 3").Rows.Count)
        Assert.Equal(0, Query("select 1 from gc_lin where tpdocum = 'ENC' and quant <> 0").Rows.Count)
        Assert.Equal(-1, Query("select convertido from gc_cab where tpdoc = 'ENC'").Rows(0)(0))
        Assert.Equal(3.0, Query("select quantidade from caltavo_local_exist where artigo = 'PA' and armazem = 'W1'").Rows(0)(0))
        Assert.Equal(2, Query("select 1 from caltavo_local_movim where tpdoc = 'EPA' and quantidade > 0").Rows.Count)
        Assert.Equal({mFicheiro & "_BAK"}, Ficheiros(mPasta))
    End Sub

    ''' <summary>
    ''' The bad line, one PA at NADA, makes the second file fail and be cancelled. The good file's
    ''' EPA and SCO still stand, and the order stays converted.
    ''' </summary>
    <Fact>
    Public Sub Producao_CancellingABadFileKeepsTheGoodFilesDocumentsAndConvertedOrder()
        Dim dp As IDataProvider = ProducaoDados()
        ContagemMa("222|L3||1|NADA|1")

        Dim docs As IsiDocComercial() = ImportaTodos(dp)

        Assert.True(Sucesso(docs(0).Res), docs(0).Res.Mensagem)
        Assert.False(Sucesso(docs(1).Res))
        Assert.Equal({"EPA", "SCO"}, Query("select tpdoc from gc_cab where tpdoc <> 'ENC' order by tpdoc").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
        Assert.Equal(-1, Query("select convertido from gc_cab where tpdoc = 'ENC'").Rows(0)(0))
        Assert.Equal({mFicheiro & "_BAK", mFicheiroMau}, Ficheiros(mPasta))
    End Sub

    ''' <summary>
    ''' The order's quantities in line order, PA first and then PB, as ProducaoDados saved them.
    ''' </summary>
    Private Function LinhasDaEncomenda() As Double()
        Return Query("select quant from gc_lin where tpdocum = 'ENC' order by numlinha").Rows.Cast(Of DataRow).Select(Function(r) CDbl(r(0))).ToArray()
    End Function

    ''' <summary>
    ''' Contagem here replaces the file ProducaoDados wrote, leaving one line of 5 PA against the 3
    ''' ordered. The error leaves only the order in gc_cab, with its lines at 3 and 2, and the file
    ''' keeps its name.
    ''' </summary>
    <Fact>
    Public Sub Producao_MoreThanTheOrderHoldsIsAnErrorAndNothingIsLeft()
        Dim dp As IDataProvider = ProducaoDados()
        Contagem("222|L1||1|2T-08-01|5")

        Dim doc As IsiDocComercial = ImportaFicheiro(dp)

        Assert.Equal("A quantidade 5 importada do artigo PA, é superior á quantidade 3 existente no documento ENC-1-1-" & Today.Year & ".", doc.Res.Mensagem)
        Assert.Equal(1, Query("select 1 from gc_cab").Rows.Count)
        Assert.Equal({3.0, 2.0}, LinhasDaEncomenda())
        Assert.Equal({mFicheiro}, Ficheiros(mPasta))
    End Sub

    ''' <summary>
    ''' The steps are run one by one, so that the cancel comes after DocumentoPosProcessar has
    ''' already succeeded.
    ''' </summary>
    <Fact>
    Public Sub Producao_CancelAfterPostProcessingGivesTheOrderBackAndReportsAFailedDelete()
        Dim dp As IDataProvider = ProducaoDados()
        Dim doc As IsiDocComercial = AteImportar(dp, dp.DocumentosParaImportar.Rows(0)("Id"))
        dp.DocumentoPosProcessar(doc)
        Assert.True(Sucesso(doc.Res), doc.Res.Mensagem)

        Dim res As isiXGCOCore2017.Result = Nothing
        ' Recusa is given the delete, EPA and the cancel. The asserts expect a failed Result that
        ' mentions "documento fechado", EPA still in gc_cab while SCO is gone, and the order given
        ' back: lines at 3 and 2 and convertido 0.
        Recusa("delete", "EPA", Sub() res = dp.DocumentoCancelarProcessamento(doc))
        dp.ConnectionsClose()

        Assert.False(Sucesso(res))
        Assert.Contains("documento fechado", res.Mensagem)
        Assert.Equal({"ENC", "EPA"}, Query("select tpdoc from gc_cab order by tpdoc").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
        Assert.Equal({3.0, 2.0}, LinhasDaEncomenda())
        Assert.Equal(0, Query("select convertido from gc_cab where tpdoc = 'ENC'").Rows(0)(0))
    End Sub

End Class
