Imports Npgsql

Namespace Global.isiXGCOCore2017

    ''' <summary>
    ''' Writes each entry as a row (time, source, user, type, text) of the table sys_log in the
    ''' database that the connection string names.
    ''' </summary>
    Public Class Logger

        Public Enum LogEntryType
            Information = 0
            Warning = 1
            [Error] = 2
        End Enum

        Private ReadOnly mConnectionString As String
        Private ReadOnly mSource As String
        Private ReadOnly mUser As String

        Public Sub New(connectionString As String, source As String, user As String)
            mConnectionString = connectionString
            mSource = source
            mUser = user
        End Sub

        ''' <summary>
        ''' The third argument is kept for the callers' signature; every entry is written.
        ''' </summary>
        Public Sub WriteEntry(texto As String, tipo As LogEntryType, registar As Boolean)
            Using cn As New NpgsqlConnection(mConnectionString)
                cn.Open()
                Using cmd As New NpgsqlCommand("insert into sys_log (origem, utilizador, tipo, texto) values (@origem, @utilizador, @tipo, @texto)", cn)
                    cmd.Parameters.AddWithValue("origem", mSource)
                    cmd.Parameters.AddWithValue("utilizador", mUser)
                    cmd.Parameters.AddWithValue("tipo", tipo.ToString())
                    cmd.Parameters.AddWithValue("texto", texto)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

    End Class

End Namespace
