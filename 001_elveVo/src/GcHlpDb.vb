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

    ''' <summary>
    ''' Which attribute columns a query brings. The tables here hold only the columns that some
    ''' code reads, so every value brings them all.
    ''' </summary>
    Public Enum Atributos
        Nenhum = 0
        All = 1
        Todos = 1
        TodosAtributos = 1
        CLI_ALL = 1
    End Enum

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

    ''' <summary>The rows of a query on the ERP database; values go in as @p0, @p1, ...</summary>
    Private Function Consulta(sql As String, ParamArray valores As Object()) As DataTable
        Dim dt As New DataTable
        Using cn As New NpgsqlConnection(DbSysBuildConnectionString())
            cn.Open()
            Using cmd As NpgsqlCommand = Comando(cn, sql, valores)
                dt.Load(cmd.ExecuteReader())
            End Using
        End Using
        Return dt
    End Function

    Private Function Comando(cn As NpgsqlConnection, sql As String, valores As Object()) As NpgsqlCommand
        Dim cmd As New NpgsqlCommand(sql, cn)
        For i As Integer = 0 To valores.Length - 1
            cmd.Parameters.AddWithValue("p" & i, If(valores(i), DBNull.Value))
        Next
        Return cmd
    End Function

    ''' <summary>The rows of a table that the caller's WHERE fragment selects, in the caller's order.</summary>
    Private Function GenericQuery(tabela As String, where As String, order As String) As DataTable
        Dim sql As String = "select * from " & tabela
        If Not String.IsNullOrEmpty(where) Then sql &= " where " & where
        If Not String.IsNullOrEmpty(order) Then sql &= " order by " & order
        Return Consulta(sql)
    End Function

    Public Function ArtigosGenericQuery(where As String, Optional order As String = "", Optional atributos As Atributos = Atributos.Nenhum) As DataTable
        Return GenericQuery("artigos", where, order)
    End Function

    Public Function SeriesGenericQuery(where As String, order As String) As DataTable
        Return GenericQuery("series", where, order)
    End Function

End Module
