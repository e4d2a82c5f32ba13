Imports elveVo
Imports isiXGCOCore2017
Imports lanreTo

''' <summary>
''' Plays the calling program: connection settings on a provider, and one listed document driven
''' through the IDataProvider steps in the program's order.
''' </summary>
Public Module Driver

    ''' <summary>Points the provider at the test database, as the program's settings do.</summary>
    Public Sub Liga(dp As IDataProvider)
        dp.BDServer = GcHlpDb.mDbServer
        dp.BDDataBase = GcHlpDb.mDbDataBase
        dp.BDUser = GcHlpDb.mDbUserId
        dp.BDPassword = GcHlpDb.mDbPassword
        For Each p As String In {"XGCOPercWin", "XGCOPercLog", "XGCOEmpresa", "XGCOLogin", "XGCOPassword", "XGCOLoginAlt", "XGCOPasswordAlt"}
            CallByName(dp, p, CallType.Let, "")
        Next
    End Sub

    Public Function Sucesso(r As Result) As Boolean
        Return r.Tipo = Result.EnumResultType.Sucesso
    End Function

    ''' <summary>
    ''' The steps for one document, each while the document is still a success; then Processado
    ''' on success or CancelarProcessamento otherwise. Returns the document with its result.
    ''' </summary>
    Public Function Importa(dp As IDataProvider, id As String) As IsiDocComercial
        Dim res As Result = dp.DocumentoEmProcessamento(id)
        If Not Sucesso(res) Then
            Dim falhado As New IsiDocComercial
            falhado.Res.Tipo = res.Tipo
            falhado.Res.Mensagem = res.Mensagem
            Return falhado
        End If
        Dim doc As IsiDocComercial = dp.DocumentoParaImportar(id)
        If Sucesso(doc.Res) Then dp.DocumentoPreProcessar(doc)
        If Sucesso(doc.Res) Then dp.DocumentoImportar(doc)
        If Sucesso(doc.Res) Then dp.DocumentoPosProcessar(doc)
        If Sucesso(doc.Res) Then
            dp.DocumentoProcessado(id)
        Else
            dp.DocumentoCancelarProcessamento(doc)
        End If
        Return doc
    End Function

End Module
