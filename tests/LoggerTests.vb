Imports isiXGCOCore2017
Imports Xunit

Public Class LoggerTests

    <Fact>
    Public Sub WriteEntry_AddsARowToTheLogTable()
        ' Prepare truncates every table, including sys_log, so the single row counted below can
        ' only come from this WriteEntry call.
        Prepare()
        Dim log As New Logger(elveVo.GcHlpDb.DbSysBuildConnectionString(), "Testes", "Sistema")

        log.WriteEntry("Importação terminada", Logger.LogEntryType.Warning, True)

        Dim dt As DataTable = Query("select origem, utilizador, tipo, datahora from sys_log where texto = @p0", "Importação terminada")
        Assert.Equal(1, dt.Rows.Count)
        Assert.Equal("Testes", dt.Rows(0)("origem"))
        Assert.Equal("Sistema", dt.Rows(0)("utilizador"))
        ' The test expects tipo to hold the entry type's name as text, not its numeric value.
        Assert.Equal("Warning", dt.Rows(0)("tipo"))
    End Sub

End Class
