Imports Npgsql

''' <summary>
''' The database helper: the connection settings the providers fill in ConnectionsOpen, and the
''' queries over the ERP's tables and this project's own.
''' </summary>
Public Module GcHlpDb

    Public mDbServer As String
    Public mDbDataBase As String
    Public mDbUserId As String
    Public mDbPassword As String

    Public mDbServerSource As String
    Public mDbDataBaseSource As String
    Public mDbUserIdSource As String
    Public mDbPasswordSource As String

    Public mModulo As String
    Public mLogFile As String

    Public Function DbSysBuildConnectionString() As String
        Return BuildConnectionString(mDbServer, mDbDataBase, mDbUserId, mDbPassword)
    End Function

    Private Function BuildConnectionString(server As String, dataBase As String, userId As String, password As String) As String
        Dim csb As New NpgsqlConnectionStringBuilder()
        csb.Host = server
        csb.Database = dataBase
        csb.Username = userId
        csb.Password = password
        Return csb.ConnectionString
    End Function

    ''' <summary>
    ''' The value itself unless it is Nothing or DBNull; nothing is converted to the default's type.
    ''' </summary>
    Public Function NotNull(value As Object, defaultValue As Object) As Object
        If IsNothing(value) OrElse IsDBNull(value) Then Return defaultValue
        Return value
    End Function

End Module
