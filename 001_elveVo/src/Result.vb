Namespace Global.isiXGCOCore2017

    ''' <summary>
    ''' The outcome of a call: its type and a message. A new Result is a success with an empty
    ''' message, so callers can read Mensagem.Length at once.
    ''' </summary>
    Public Class Result

        ''' <summary>
        ''' Every name used for a success is 0, the value a new Result starts with; the names used
        ''' for the same failure share one non-zero value.
        ''' </summary>
        Public Enum EnumResultType
            NoError = 0
            Clean = 0
            Ok = 0
            Sucesso = 0
            Exito = 0
            swOK = 0
            Information = 0
            [Error] = 1
            Erro = 1
            Err = 1
            swError = 1
            Warning = 2
            UserError = 3
            Not_Implemented = 4
        End Enum

        Public Property Tipo As EnumResultType
        Public Property Mensagem As String = ""
        Public Property Erro As String

        Public Sub New()
        End Sub

        Public Sub New(tipo As EnumResultType)
            Me.Tipo = tipo
        End Sub

        Public Sub New(tipo As EnumResultType, mensagem As String)
            Me.Tipo = tipo
            Me.Mensagem = mensagem
        End Sub

    End Class

End Namespace
