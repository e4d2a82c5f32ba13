Imports isiXGCOCore2017
Public Class IsiDocComercial
    ''' <summary>
    ''' Starts in the no-error state, and nothing in this class changes it; the Res property hands
    ''' out this same instance, so callers record outcomes by mutating it.
    ''' </summary>
    Private mRes As New Result(Result.EnumResultType.NoError, "")
    ''' <summary>
    ''' Created once with the document and never replaced, so every reader of Header sees and edits
    ''' the same instance.
    ''' </summary>
    Private mHdr As New IsiDocComHeader
    ''' <summary>
    ''' Unlike the other lists, this reference is swapped out by Ordena, so a reference taken from
    ''' Lines before sorting keeps the old order.
    ''' </summary>
    Private mLns As New List(Of IsiDocComLine)
    ''' <summary>
    ''' Read-only from outside only in the sense that the reference cannot be reassigned; callers
    ''' add and remove keys directly on the returned list.
    ''' </summary>
    Private mDocsOriginais As New List(Of IsiDocComKey)
    Private mDocsCriados As New List(Of IsiDocComKey)


    ''' <summary>
    ''' Returns the live header object rather than a copy, so changes made through it are changes to
    ''' this document.
    ''' </summary>
    Public ReadOnly Property Header() As IsiDocComHeader
        Get
            Return mHdr
        End Get
    End Property
    ''' <summary>
    ''' Returns whatever list mLns currently points to; call it again after Ordena to get the sorted
    ''' list.
    ''' </summary>
    Public ReadOnly Property Lines() As List(Of IsiDocComLine)
        Get
            Return mLns
        End Get
    End Property

    Public ReadOnly Property DocsOriginais() As List(Of IsiDocComKey)
        Get
            Return mDocsOriginais
        End Get
    End Property
    Public ReadOnly Property DocsCriados() As List(Of IsiDocComKey)
        Get
            Return mDocsCriados
        End Get
    End Property

    Public ReadOnly Property Res() As Result
        Get
            Return mRes
        End Get
    End Property

    ''' <summary>
    ''' Sorts the lines by one of two keys chosen by name; any other value of por, including
    ''' Nothing, leaves the lines untouched.
    ''' </summary>
    Public Sub Ordena(por As String)
        ' Builds a new sorted list and replaces mLns with it instead of sorting in place; LINQ
        ' ordering is stable, so lines with equal NumeroOriginal keep their relative order.
        If por = "NumeroOriginal" Then mLns = (From c In mLns Order By c.NumeroOriginal Ascending).ToList
        ' The two names are distinct, so at most one of these two statements sorts on any call.
        If por = "NumeroLinha" Then mLns = (From c In mLns Order By c.NumeroDaLinha Ascending).ToList
    End Sub

End Class

Public Class IsiDocComHeader
    ''' <summary>
    ''' TipoTerceiro below is declared as Integer, not as this enum, so the header accepts any
    ''' number; the members only give names to 1 and 2.
    ''' </summary>
    Public Enum EnumTipoTerceiro
        Fornecedor = 1
        Cliente = 2
    End Enum

    Public Property ExternalId As String
    Public Property Alterado As Boolean
    Public Property Abatimentos As Double
    Public Property Ano As Integer
    Public Property BlNotasTerceiro As String
    Public Property CodigoPostalDescarga As String
    Public Property Data As String
    Public Property DataAprovacao As String
    Public Property DataCarga As String
    Public Property DataDescarga As String
    Public Property DescontoCabecalho As Double
    Public Property DescontoCabValor As Double
    Public Property DocRefNumberCodeOriginal As Integer
    Public Property DocRefNumberOriginal As String
    Public Property EncAprovada As Integer
    Public Property Finaliza As Boolean
    Public Property HoraCarga As String
    Public Property HoraDescarga As String
    Public Property IVAIncluido As Integer
    Public Property LocalCarga As String
    Public Property LocalDescarga As String
    Public Property Matricula As String
    Public Property MatriculaReboque As String
    Public Property MeioDeTransporte As String
    Public Property ModoDePagamento As String
    Public Property ModoExpedicao As String
    Public Property Moeda As String
    Public Property MoradaDescarga As String
    Public Property MotivoAnulacao As String
    Public Property NossoNoDocumento As Long
    Public Property NumeroContribuinte As String
    Public Property OndeCobrar As String
    Public Property OndeEntregarDoc As String
    Public Property OndeEnviarDoc As String
    Public Property Observacoes As String
    Public Property Origem As BaseXGCOApi.NextOrigemDocumento
    Public Property Pais As String
    Public Property PaisDescarga As String
    Public Property Processo As String
    Public Property RegimeIva As String
    Public Property Sector As String
    Public Property Serie As Integer
    Public Property Terceiro As String
    Public Property TipoDocumento As String
    Public Property TipoMovimento As String
    Public Property TipoPreco As Integer
    ''' <summary>
    ''' An unset header leaves this at 0, which matches no member of EnumTipoTerceiro.
    ''' </summary>
    Public Property TipoTerceiro As Integer
    Public Property Vendedor As String
    Public Property VossoNoDocumento As String
    Public Property NumeracaoExterna As Boolean
    Public Property SystemEntryDate As String
    Public Property CriouDocumento As Boolean
    Public Property GeraMovContabilistico As Boolean
    Public Property CriouDocContabilistico As Boolean
    Public Property ModeloImpressao As String
    Public Property SaidaDeStock As Boolean
    Public Property Imprime As Boolean
    Public Property DocReference As String
    Public Property Reason As String
    Public Property DOCREFNUMBERCODE_ORIGINAL As String
    Public Property DOCREFNUMBER_ORIGINAL As String
    Public Property FEGLNEMPRESA As String
    Public Property FEIDDEPTERCEIRO As String
    Public Property FETPDOCOUTRO As String
    Public Property DTPRESTACAO As String
    Public Property SaftAjustaTotais As Boolean
    Public Property SaftInvoiceStatus As String
    Public Property SaftDocTotTaxPayable As Double
    Public Property SaftDocTotNetTotal As Double
    Public Property SaftDocTotGrossTotal As Double
End Class
''' <summary>
''' Deriving from Result lets each key carry its own success or error outcome alongside the values
''' that identify a document.
''' </summary>
Public Class IsiDocComKey
    Inherits isiXGCOCore2017.Result
    ''' <summary>
    ''' TipoDocumento and Sector start empty rather than Nothing, so string operations on a fresh
    ''' key do not need a null check; Data and DirecaoMovimento have no initializer and start as
    ''' Nothing.
    ''' </summary>
    Private mTipoDocumento As String = String.Empty
    Private mSector As String = String.Empty
    Private mSerie As Integer
    Private mNumero As Integer
    Private mAno As Integer
    ''' <summary>
    ''' Finaliza and Imprime default to False explicitly; GeraMovContabilisticos has no initializer
    ''' but is also False, since that is the Boolean default.
    ''' </summary>
    Private mFinaliza As Boolean = False
    Private mImprime As Boolean = False
    Private mDirecaoMovimento As String
    Private mData As String
    Private mGeraMovContabilisticos As Boolean

    Public Property Data() As String
        Get
            Return mData
        End Get
        Set(ByVal value As String)
            mData = value
        End Set
    End Property
    Public Property TipoDocumento() As String
        Get
            Return mTipoDocumento
        End Get
        Set(ByVal value As String)
            mTipoDocumento = value
        End Set
    End Property
    Public Property Serie() As Integer
        Get
            Return mSerie
        End Get
        Set(ByVal value As Integer)
            mSerie = value
        End Set
    End Property
    Public Property Numero() As Integer
        Get
            Return mNumero
        End Get
        Set(ByVal value As Integer)
            mNumero = value
        End Set
    End Property
    Public Property Ano() As Integer
        Get
            Return mAno
        End Get
        Set(ByVal value As Integer)
            mAno = value
        End Set
    End Property
    Public Property Sector() As String
        Get
            Return mSector
        End Get
        Set(ByVal value As String)
            mSector = value
        End Set
    End Property
    Public Property Finaliza As Boolean
        Get
            Return mFinaliza
        End Get
        Set(ByVal value As Boolean)
            mFinaliza = value
        End Set
    End Property
    Public Property GeraMovContabilisticos As Boolean
        Get
            Return mGeraMovContabilisticos
        End Get
        Set(ByVal value As Boolean)
            mGeraMovContabilisticos = value
        End Set
    End Property
    Public Property Imprime As Boolean
        Get
            Return mImprime
        End Get
        Set(ByVal value As Boolean)
            mImprime = value
        End Set
    End Property

    Public Property DirecaoMovimento As String
        Get
            Return mDirecaoMovimento
        End Get
        Set(ByVal value As String)
            mDirecaoMovimento = value
        End Set
    End Property

End Class
''' <summary>
''' Holds two keys side by side, with Origem for one document and Destino for the other.
''' </summary>
Public Class IsiDocComKeyPar
    ''' <summary>
    ''' Both sides are created up front, so a new pair never returns Nothing from Origem or Destino
    ''' unless a caller assigns Nothing through a setter.
    ''' </summary>
    Private _Origem As New IsiDocComKey
    Private _Destino As New IsiDocComKey

    Public Property Origem() As IsiDocComKey
        Get
            Return _Origem
        End Get
        Set(ByVal value As IsiDocComKey)
            _Origem = value
        End Set
    End Property
    Public Property Destino() As IsiDocComKey
        Get
            Return _Destino
        End Get
        Set(ByVal value As IsiDocComKey)
            _Destino = value
        End Set
    End Property

End Class
