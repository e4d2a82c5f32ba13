' Stand-in for the ERP's commercial document object (the ERP is a host program that is not rebuilt
' here): its header, lines, lot and serial-number movements, the values it suggests for a line and
' the totals it computes.
Public Class DocComercial

    Private ReadOnly mSessao As Sessao
    Private mTotal As Double
    Private mCliente As Terceiro

    Friend ReadOnly TodasLinhas As New List(Of LinhaDocComercial)
    Friend ReadOnly Lotes As New List(Of LoteLinhaDocComercial)
    Friend ReadOnly NumerosSerie As New List(Of NumSerieLinhaDocComercial)
    ''' <summary>How many lines, from the first, are already in the database.</summary>
    Friend LinhasGravadas As Integer

    Friend Sub New(sessao As Sessao)
        mSessao = sessao
    End Sub

    Public ReadOnly Property Cab As New Cabecalho
    Public Property Origem As Integer

    ''' <summary>The document's third party: a supplier for TipoTerceiro 1, a client otherwise.</summary>
    Public ReadOnly Property Cliente As Terceiro
        Get
            If mCliente Is Nothing Then
                Dim tabela As String = If(Cab.TipoTerceiro = 1, "fornecedores", "clientes")
                Dim dt As DataTable = mSessao.Consulta("select regiva from " & tabela & " where codigo=@p0", Cab.Terceiro)
                mCliente = New Terceiro With {.REGIVA = If(dt.Rows.Count > 0, dt.Rows(0)("regiva"), "")}
            End If
            Return mCliente
        End Get
    End Property

    Public ReadOnly Property IsNotaCredito As Boolean
        Get
            Dim dt As DataTable = mSessao.Consulta("select notacredito from tiposdoc where codigo=@p0", Cab.TipoDocumento)
            Return dt.Rows.Count > 0 AndAlso CBool(dt.Rows(0)(0))
        End Get
    End Property

    ''' <summary>
    ''' Computes the total with VAT: each line's quantity times price, less its discount, less the
    ''' header discount, plus its VAT, rounded to cents. Returns 0.
    ''' </summary>
    Public Function Validar() As Long
        Dim total As Double = 0
        For Each l As LinhaDocComercial In TodasLinhas
            total += l.Quantidade * l.PrecoUnitario * (1 - l.TaxaDesconto / 100) * (1 - Cab.DescontoCabecalho / 100) * (1 + l.TaxaIva / 100)
        Next
        mTotal = Math.Round(total, 2)
        Return 0
    End Function

    ''' <summary>The total as the last Validar computed it.</summary>
    Public ReadOnly Property TotalDocumentoComIVA As Double
        Get
            Return mTotal
        End Get
    End Property

    ''' <summary>
    ''' Fills the line from its article's row, each flag for one value. A line without an article,
    ''' or with an unknown one, is left as it is.
    ''' </summary>
    Public Sub SugereValoresLin(lin As LinhaDocComercial, preco As Boolean, descricao As Boolean, unidade As Boolean,
                                taxaIva As Boolean, desconto As Boolean, armazem As Boolean, factor As Boolean)
        If String.IsNullOrEmpty(lin.Artigo) Then Return
        Dim dt As DataTable = mSessao.Consulta("select * from artigos where codigo=@p0", lin.Artigo)
        If dt.Rows.Count = 0 Then Return
        Dim art As DataRow = dt.Rows(0)
        If preco Then lin.PrecoUnitario = art("preco")
        If descricao Then lin.Descricao = art("nome")
        If unidade Then lin.Unidade = art("unidade")
        If taxaIva Then lin.TaxaIva = art("iva")
        If desconto Then lin.TaxaDesconto = art("desconto")
        If armazem Then lin.Armazem = art("armazem")
        If factor Then lin.Factor = 1
    End Sub

    ''' <summary>Appends the line and gives it the next line number, which it returns.</summary>
    Public Function AdicionaLinha(lin As LinhaDocComercial) As Integer
        lin.NumeroDaLinha = If(TodasLinhas.Count = 0, 0, TodasLinhas.Max(Function(l) l.NumeroDaLinha)) + 1
        TodasLinhas.Add(lin)
        Return lin.NumeroDaLinha
    End Function

    Public ReadOnly Property Linhas(numeroDaLinha As Integer) As LinhaDocComercial
        Get
            Return TodasLinhas.Find(Function(l) l.NumeroDaLinha = numeroDaLinha)
        End Get
    End Property

    ''' <summary>Adds a lot movement to a line; returns how many the document holds.</summary>
    Public Function AdicionaLote(lote As LoteLinhaDocComercial) As Integer
        Lotes.Add(lote)
        Return Lotes.Count
    End Function

    ''' <summary>Adds a serial number to a line; returns how many the document holds.</summary>
    Public Function AdicionaNumeroSerie(numeroSerie As NumSerieLinhaDocComercial) As Integer
        NumerosSerie.Add(numeroSerie)
        Return NumerosSerie.Count
    End Function

End Class

''' <summary>The document's header fields.</summary>
Public Class Cabecalho
    Public Property TipoDocumento As String = ""
    Public Property Serie As Integer
    Public Property NossoNoDocumento As Long
    Public Property Ano As Integer
    Public Property Data As String = ""
    Public Property Sector As String = ""
    Public Property TipoTerceiro As Integer
    Public Property Terceiro As String = ""
    Public Property NumeroContribuinte As String = ""
    Public Property Vendedor As String = ""
    Public Property RegimeIva As String = ""
    Public Property Moeda As String = ""
    Public Property TipoPreco As Integer
    Public Property IvaIncluido As Integer
    Public Property DescontoCabecalho As Double
    Public Property VossoNoDocumento As String = ""
    Public Property Processo As String = ""
    Public Property Observacoes As String = ""
    Public Property CodigoPostalDescarga As String = ""
    Public Property MoradaDescarga As String = ""
    Public Property LocalDescarga As String = ""
    Public Property PaisDescarga As String = ""
    Public Property OndeCobrar As String = ""
    Public Property OndeEntregarDoc As String = ""
    Public Property OndeEnviarDoc As String = ""
    Public Property DataCarga As String = ""
    Public Property HoraCarga As String = ""
    Public Property Matricula As String = ""
    Public Property MatriculaReboque As String = ""
    Public Property MeioDeTransporte As String = ""
    Public Property ModoExpedicao As String = ""
    Public Property DocRefNumberCodeOriginal As String = ""
    Public Property DocRefNumberOriginal As String = ""
    Public Property FEGLNEmpresa As String = ""
    Public Property FEIdDepTerceiro As String = ""
    Public Property FETpDocOutro As String = ""
    Public Property DtPrestacao As String = ""
    Public Property Reference As String = ""
    Public Property Reason As String = ""
End Class

''' <summary>The third party of a document, as far as the callers read it.</summary>
Public Class Terceiro
    Public Property REGIVA As String
End Class
