Imports isiXGCOCore2017
Imports System.Runtime.InteropServices

''' <summary>
''' Drives the ERP's session, on the database that GcHlpDb points to, and hands its document,
''' line, lot and serial-number objects to the callers, who use them late-bound. A call that
''' returns Nothing leaves the reason in Estado.
''' </summary>
Public Class BaseXGCOApi

    ''' <summary>
    ''' The open ERP session. It is Nothing until Inicializar succeeds and again after Terminar.
    ''' Every public member except GenericReleaseApiObject checks it through SemSessao before doing
    ''' anything.
    ''' </summary>
    Private mSessao As XGCO.Sessao

    Public Property VersaoGestaoEmpresarial As VersoesGestaoEmpresarial
    ''' <summary>
    ''' Only Falha writes this property. A successful call returns a fresh Result and leaves Estado
    ''' untouched, so Estado holds the last failure, not the outcome of the last call.
    ''' </summary>
    Public Property Estado As New Result()

    ''' <summary>Opens the session; sign-in is the ERP's and is not checked here.</summary>
    Public Function Inicializar(percWin As String, percLog As String, empresa As String, login As String,
                                password As String, loginAlt As String, passwordAlt As String) As Result
        ' Terminar runs first, so calling Inicializar twice disposes the earlier session instead
        ' of keeping two open. If the constructor throws, mSessao stays Nothing and the error is
        ' both returned and kept in Estado.
        Terminar()
        Return Executa(Sub() mSessao = New XGCO.Sessao(GcHlpDb.DbSysBuildConnectionString()))
    End Function

    Public Sub Terminar()
        If mSessao IsNot Nothing Then mSessao.Dispose()
        mSessao = Nothing
    End Sub

    Public Function DocComercialAlocar() As Object
        If SemSessao() Then Return Nothing
        Return mSessao.NovoDocumento()
    End Function

    Public Function DocComercialLer(tipo As String, numero As Long, serie As Integer, ano As Integer) As Object
        If SemSessao() Then Return Nothing
        Dim doc As Object = Nothing
        ' Nothing can come back for two reasons: Ler threw, and Executa already recorded the
        ' message, or Ler returned Nothing without throwing, which is turned into the "does not
        ' exist" failure here. Callers must read Estado to tell them apart.
        If Executa(Sub() doc = mSessao.Ler(tipo, numero, serie, ano)).Tipo = Result.EnumResultType.NoError AndAlso doc Is Nothing Then
            Falha(NaoExiste(tipo, numero, serie, ano))
        End If
        Return doc
    End Function

    Public Function DocComercialFinalizar(doc As Object, origem As NextOrigemDocumento, criando As Boolean, finaliza As Boolean) As Result
        ' SemSessao has just stored the "not initialized" failure in Estado, so returning Estado
        ' hands that failure back.
        If SemSessao() Then Return Estado
        Return Executa(Sub() mSessao.Gravar(doc, origem, criando, finaliza))
    End Function

    Public Function DocComercialDelete(tipo As String, numero As Long, serie As Integer, ano As Integer) As Result
        If SemSessao() Then Return Estado
        Dim apagado As Boolean = False
        Dim res As Result = Executa(Sub() apagado = mSessao.Apagar(tipo, numero, serie, ano))
        ' Apagar returning False without an exception counts as a missing document, so a delete
        ' never reports success when no document was removed.
        If res.Tipo = Result.EnumResultType.NoError AndAlso Not apagado Then Return Falha(NaoExiste(tipo, numero, serie, ano))
        Return res
    End Function

    Public Function DocumentoContabilisticoCriar(doc As Object) As Result
        If SemSessao() Then Return Estado
        Return Executa(Sub() mSessao.CriarDocContabilistico(doc))
    End Function

    ''' <summary>
    ''' Lines, lots and serial numbers are created directly rather than by the session. They are
    ''' still refused while no session is open.
    ''' </summary>
    Public Function DocComercialLinhaAlocar() As Object
        If SemSessao() Then Return Nothing
        Return New XGCO.LinhaDocComercial()
    End Function

    Public Function DocComercialLinhaLotesAlocar() As Object
        If SemSessao() Then Return Nothing
        Return New XGCO.LoteLinhaDocComercial()
    End Function

    Public Function DocComercialLinhaNumSeriesAlocar() As Object
        If SemSessao() Then Return Nothing
        Return New XGCO.NumSerieLinhaDocComercial()
    End Function

    ''' <summary>Releases a COM object; Nothing, a managed object or one released before is left alone.</summary>
    Public Sub GenericReleaseApiObject(obj As Object)
        ' FinalReleaseComObject drops every runtime-callable-wrapper reference at once, so any
        ' other holder of the same object can no longer use it after this call.
        If obj IsNot Nothing AndAlso Marshal.IsComObject(obj) Then Marshal.FinalReleaseComObject(obj)
    End Sub

    Private Function SemSessao() As Boolean
        If mSessao IsNot Nothing Then Return False
        Falha("A API do XGCO não está inicializada.")
        Return True
    End Function

    Private Shared Function NaoExiste(tipo As String, numero As Long, serie As Integer, ano As Integer) As String
        ' The series comes before the number. For example, tipo "FT", numero 12 and serie 3 give
        ' "O documento FT 3/12 de …".
        Return String.Format("O documento {0} {1}/{2} de {3} não existe.", tipo, serie, numero, ano)
    End Function

    Private Function Falha(mensagem As String) As Result
        ' A new Result replaces Estado rather than changing the old one, so a Result that a caller
        ' got earlier keeps its own values.
        Estado = New Result(Result.EnumResultType.Error, mensagem)
        Return Estado
    End Function

    ''' <summary>Runs the call; an exception becomes the failed Result, kept in Estado.</summary>
    Private Function Executa(chamada As Action) As Result
        Try
            chamada()
            Return New Result()
        Catch ex As Exception
            Return Falha(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Several names share one value (0 and 2 each have more than one), so comparisons treat them
    ''' as equal. ToString on a shared value may return any of its names.
    ''' </summary>
    Public Enum VersoesGestaoEmpresarial
        XGCO2017 = 0
        Ver2017 = 0
        Prj_2017 = 0
        seNominal2017 = 0
        v2014 = 1
        Lince2014 = 1
        Vs2008 = 2
        Vs90 = 2
        M4 = 4
        M8 = 8
    End Enum

    ''' <summary>
    ''' None and NaoDefinida are both 0, the value an unset variable of this type holds.
    ''' </summary>
    Public Enum NextOrigemDocumento
        None = 0
        NaoDefinida = 0
        NaoAplicavel = 1
        Preparacao = 2
        Finalizado = 3
        Manual = 4
        Api = 5
        Ficheiro = 6
        Interno = 7
        OrigemInternaVenda = 8
        Transferencias = 9
        Transportes = 10
        Next_Importacao_SAFT = 11
    End Enum

    Public Enum NextTiposLinha
        Movimento = 1
        Informativo = 2
        ImpressaoDFZ = 3
    End Enum

    Public Enum EnumTipoPreco
        PorDefeito = 0
    End Enum

    Public Enum SimNao
        Nao = 0
    End Enum

End Class
