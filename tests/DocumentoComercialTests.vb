Imports elveVo
Imports isiXGCOCore2017
Imports Xunit

''' <summary>
''' Drives DocumentoComercial directly against the test database: each test builds an
''' IsiDocComercial in memory, imports it through Importa and checks what was written to gc_cab,
''' gc_lin and related tables. xUnit creates a fresh instance for every test, so the constructor
''' seeding and Dispose run around each one.
''' </summary>
Public Class DocumentoComercialTests
    Implements IDisposable

    ''' <summary>
    ''' Opened in the constructor once the seed rows exist and ended in Dispose; mDocCom works
    ''' through it.
    ''' </summary>
    Private ReadOnly mApi As BaseXGCOApi
    Private ReadOnly mDocCom As DocumentoComercial

    Public Sub New()
        Prepare()
        ' Prices and VAT rates here feed every line built with the UseDefault flags, which is why
        ' A1 gives prunit 10 and A2 gives the description Artigo 2, both at 23%.
        Exec("insert into artigos (codigo, nome, preco, iva) values ('A1', 'Artigo 1', 10, 23), ('A2', 'Artigo 2', 20, 23)")
        Exec("insert into clientes (codigo, nome) values ('C1', 'Cliente 1')")
        ' Series 1 is the only FT series, and it is the one NovoDoc puts in every header.
        Exec("insert into series (tipodoc, serie) values ('FT', 1)")
        mApi = NovaApi()
        mDocCom = New DocumentoComercial(mApi)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mApi.Terminar()
    End Sub

    ''' <summary>
    ''' Header for FT series 1 of client C1. The date is a day-month-year string, and the importer
    ''' takes the year from it, so 15-03-2026 gives 2026. Document number and external numbering are
    ''' left for each test to set.
    ''' </summary>
    Private Shared Function NovoDoc(data As String, ParamArray linhas As IsiDocComLine()) As IsiDocComercial
        Dim doc As New IsiDocComercial
        With doc.Header
            .TipoDocumento = "FT"
            .Serie = 1
            .Data = data
            .TipoTerceiro = 2
            .Terceiro = "C1"
        End With
        doc.Lines.AddRange(linhas)
        Return doc
    End Function

    ''' <summary>
    ''' Stock line in warehouse W1 whose price, description, VAT, discount and unit all come from
    ''' the article record. The same numero goes into both NumeroDaLinha and NumeroOriginal.
    ''' </summary>
    Private Shared Function Linha(artigo As String, quantidade As Double, Optional numero As Integer = 0, Optional lote As String = "") As IsiDocComLine
        Return New IsiDocComLine With {.TipoDeLinha = 1, .Artigo = artigo, .Armazem = "W1", .Quantidade = quantidade,
            .NumeroDaLinha = numero, .NumeroOriginal = numero, .NossoLote = lote, .UseDefaultPrecoUnitario = True,
            .UseDefaultDescricao = True, .UseDefaultTaxaIva = True, .UseDefaultDesconto = True, .UseDefaultUnidade = True}
    End Function

    ''' <summary>
    ''' Quantity-one line whose price and VAT come from the caller instead of the article, so totals
    ''' are exact: Comprado("A1", 10, 23) is worth 10 × 1.23 = 12.3.
    ''' </summary>
    Private Shared Function Comprado(artigo As String, preco As Double, iva As Double) As IsiDocComLine
        Dim l As IsiDocComLine = Linha(artigo, 1)
        l.UseDefaultPrecoUnitario = False
        l.UseDefaultTaxaIva = False
        l.PrecoUnitario = preco
        l.TaxaIva = iva
        Return l
    End Function

    ''' <summary>
    ''' Imports with Nothing as the second argument and fails the test with the result's message
    ''' unless it is NoError. The header of doc is updated in place, which is how the tests read the
    ''' number and year afterwards.
    ''' </summary>
    Private Function Importa(doc As IsiDocComercial) As Result
        Dim res As Result = mDocCom.InsertFromIsiDoc(doc, Nothing)
        Assert.True(res.Tipo = Result.EnumResultType.NoError, res.Mensagem)
        Return res
    End Function

    Private Shared Function Linhas(numero As Long) As DataTable
        Return Query("select numlinha, tipolinha, artigo, descr, quant, prunit, iva from gc_lin where tpdocum = 'FT' and nnumdoc = @p0 order by numlinha", numero)
    End Function

    <Fact>
    Public Sub NewDocument_IsNumberedAndSavedWithItsLines()
        ' No number is given, so the two imports take 1 and 2 in sequence.
        Dim primeiro As IsiDocComercial = NovoDoc("15-03-2026", Linha("A1", 2), Linha("A2", 1))
        Importa(primeiro)
        Dim segundo As IsiDocComercial = NovoDoc("16-03-2026", Linha("A2", 3))
        Importa(segundo)

        Assert.True(primeiro.Header.CriouDocumento)
        Assert.Equal(1L, primeiro.Header.NossoNoDocumento)
        Assert.Equal(2L, segundo.Header.NossoNoDocumento)
        Assert.Equal(2026, primeiro.Header.Ano)
        Dim lns As DataTable = Linhas(1)
        Assert.Equal(2, lns.Rows.Count)
        Assert.Equal("A1", lns.Rows(0)("artigo"))
        Assert.Equal(2.0, lns.Rows(0)("quant"))
        Assert.Equal(10.0, lns.Rows(0)("prunit"))
        Assert.Equal("Artigo 2", lns.Rows(1)("descr"))
        ' Total of document 1: (2 × 10 + 1 × 20) × 1.23 = 49.2.
        Assert.Equal(1, Query("select 1 from gc_cab where tpdoc = 'FT' and nnumdoc = 1 and terceiro = 'C1' and totaldoc = 49.2").Rows.Count)
    End Sub

    <Fact>
    Public Sub ExternalNumbering_KeepsTheNumberAndTakesTheYearFromTheDate()
        Dim doc As IsiDocComercial = NovoDoc("05-02-2025", Linha("A1", 1))
        ' With NumeracaoExterna the given 123 is kept instead of being replaced by the next
        ' number. The year comes from 05-02-2025, which is stored as 2025-02-05.
        doc.Header.NumeracaoExterna = True
        doc.Header.NossoNoDocumento = 123
        Importa(doc)

        Assert.Equal(123L, doc.Header.NossoNoDocumento)
        Assert.Equal(2025, doc.Header.Ano)
        Assert.Equal(1, Query("select 1 from gc_cab where nnumdoc = 123 and ano = 2025 and data = '2025-02-05'").Rows.Count)
    End Sub

    <Fact>
    Public Sub WithAnOriginal_LinesAreSortedByNumberAndLotsOfOneArticleMerge()
        ' The lines arrive numbered 1, 3, 2. The two A1 lines carry lots L1 (quantity 3) and L2
        ' (quantity 2).
        Dim doc As IsiDocComercial = NovoDoc("15-03-2026", Linha("A1", 3, 1, "L1"), Linha("A2", 1, 3), Linha("A1", 2, 2, "L2"))
        doc.DocsOriginais.Add(New IsiDocComKey With {.TipoDocumento = "ECL", .Serie = 1, .Numero = 7, .Data = "01-03-2026"})
        Importa(doc)

        Dim lns As DataTable = Linhas(1)
        Assert.Equal(3, lns.Rows.Count)
        Assert.Equal("ECL 1/7 de 01-03-2026", lns.Rows(0)("descr"))
        Assert.Equal(CInt(BaseXGCOApi.NextTiposLinha.Informativo), lns.Rows(0)("tipolinha"))
        Assert.Equal("A1", lns.Rows(1)("artigo"))
        Assert.Equal(5.0, lns.Rows(1)("quant"))
        Assert.Equal("A2", lns.Rows(2)("artigo"))
        Dim lotes As DataTable = Query("select codlote, quantidade from gc_lin_lotes where numlinha = 2 order by codlote")
        Assert.Equal(2, lotes.Rows.Count)
        Assert.Equal("L1", lotes.Rows(0)("codlote"))
        Assert.Equal(3.0, lotes.Rows(0)("quantidade"))
        Assert.Equal(2.0, lotes.Rows(1)("quantidade"))
    End Sub

    <Fact>
    Public Sub SaftTotals_ShortfallGetsAnAdjustmentLineAndExcessAHeaderDiscount()
        ' Both documents are worth 12.3 (10 at 23%). Against a target of 12.5, the shortfall of
        ' 0.2 is added as an Ajuste de valor line priced at 0.2.
        Dim abaixo As IsiDocComercial = NovoDoc("15-03-2026", Comprado("A1", 10, 23))
        abaixo.Header.SaftAjustaTotais = True
        abaixo.Header.SaftDocTotGrossTotal = 12.5
        Importa(abaixo)
        ' Against a target of 12, the excess of 0.3 becomes a header discount of 0.3 × 100 / 12.3
        ' ≈ 2.439% and no line is added, as the last assertion checks.
        Dim acima As IsiDocComercial = NovoDoc("15-03-2026", Comprado("A1", 10, 23))
        acima.Header.SaftAjustaTotais = True
        acima.Header.SaftDocTotGrossTotal = 12
        Importa(acima)

        Dim lns As DataTable = Linhas(1)
        Assert.Equal(2, lns.Rows.Count)
        Assert.Equal("Ajuste de valor", lns.Rows(1)("descr"))
        Assert.Equal(0.2, CDbl(lns.Rows(1)("prunit")), 6)
        Dim cab As DataTable = Query("select nnumdoc, totaldoc, descontocab from gc_cab order by nnumdoc")
        Assert.Equal(12.5, cab.Rows(0)("totaldoc"))
        Assert.Equal(12.0, cab.Rows(1)("totaldoc"))
        Assert.Equal(0.3 * 100 / 12.3, CDbl(cab.Rows(1)("descontocab")), 6)
        Assert.Equal(1, Linhas(2).Rows.Count)
    End Sub

    <Fact>
    Public Sub Abatimentos_RaiseTheHeaderDiscount()
        ' A rebate of 10 on a 200 document at 0% VAT becomes a header discount of 10 / 200 × 100 =
        ' 5%, which gives a total of 190.
        Dim doc As IsiDocComercial = NovoDoc("15-03-2026", Comprado("A1", 200, 0))
        doc.Header.Abatimentos = 10
        Importa(doc)

        Assert.Equal(1, Query("select 1 from gc_cab where descontocab = 5 and totaldoc = 190").Rows.Count)
    End Sub

    <Fact>
    Public Sub ExistingDocument_GetsTheNewLinesAppended()
        Importa(NovoDoc("15-03-2026", Linha("A1", 2), Linha("A2", 1)))
        Dim mais As IsiDocComercial = NovoDoc("20-03-2026", Linha("A2", 4))
        mais.Header.NossoNoDocumento = 1
        Importa(mais)

        Dim lns As DataTable = Linhas(1)
        Assert.Equal(3, lns.Rows.Count)
        Assert.Equal(3, lns.Rows(2)("numlinha"))
        Assert.Equal(4.0, lns.Rows(2)("quant"))
        Assert.Equal(1, Query("select 1 from gc_cab").Rows.Count)
    End Sub

    <Fact>
    Public Sub Delete_RemovesTheDocument_AndLoadOfAMissingOneGivesTheReason()
        Importa(NovoDoc("15-03-2026", Linha("A1", 2)))
        Importa(NovoDoc("15-03-2026", Linha("A2", 1)))
        ' Load returns a late-bound object. Document 2 has a single line, which the object exposes
        ' at index 1.
        Dim carregado As Object = mDocCom.Load("FT", 2, 1, 2026, New Result())
        Assert.Equal("A2", carregado.Linhas(1).Artigo)
        mDocCom.Release(carregado)

        ' Delete takes type, number, series and year in that order. Document 1, which has the same
        ' type, series and year, must survive.
        Assert.Equal(Result.EnumResultType.NoError, mDocCom.Delete("FT", 2, 1, 2026).Tipo)

        Assert.Equal(1, Query("select 1 from gc_cab where nnumdoc = 1").Rows.Count)
        Assert.Equal(0, Query("select 1 from gc_cab where nnumdoc = 2").Rows.Count)
        Assert.Equal(0, Linhas(2).Rows.Count)
        ' For a missing document, Load returns Nothing and reports the reason through the Result
        ' passed in.
        Dim res As New Result()
        Assert.Null(mDocCom.Load("FT", 2, 1, 2026, res))
        Assert.NotEqual(Result.EnumResultType.NoError, res.Tipo)
        Assert.Contains("não existe", res.Mensagem)
    End Sub

    <Fact>
    Public Sub GeraMovContabilistico_RecordsTheAccountingEntry()
        ' 100 at 23% gives the 123 that the accounting row must carry.
        Dim doc As IsiDocComercial = NovoDoc("15-03-2026", Comprado("A1", 100, 23))
        doc.Header.GeraMovContabilistico = True
        Importa(doc)

        Assert.True(doc.Header.CriouDocContabilistico)
        Assert.Equal(1, Query("select 1 from contabilidade where tpdoc = 'FT' and nnumdoc = 1 and terceiro = 'C1' and valor = 123").Rows.Count)
    End Sub

End Class
