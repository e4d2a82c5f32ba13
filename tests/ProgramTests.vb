Imports System.IO
Imports elveVo
Imports lanreTo
Imports Xunit

''' <summary>The start: the example program and the Importer it builds providers with.</summary>
Public Class ProgramTests

    <Fact>
    Public Sub Main_ImportsWhatItsSettingsNameAndLogsTheOutcome()
        Prepare()
        Dim definicoes As String = Path.GetTempFileName()
        ' DocumentosEquivalencias appears twice, first empty and then filled; documents 1 and 2
        ' can only succeed if the filled value reaches the provider.
        File.WriteAllLines(definicoes, {"# Daltanor", "BDServer=" & GcHlpDb.mDbServer, "BDDataBase=" & GcHlpDb.mDbDataBase,
            "BDUser=" & GcHlpDb.mDbUserId, "BDPassword=" & GcHlpDb.mDbPassword, "", "DataSource=" & Path.Combine(Root, "tests", "data", "daltanor.xlsx"),
            "DocumentosEquivalencias=", "DocumentosEquivalencias=ECL,,,S;FT,1,LOJA,S,N"})
        Dim saida As New StringWriter()
        Dim consola As TextWriter = Console.Out
        ' Main's per-document lines are captured from Console. Restoring the writer in Finally
        ' keeps later output on the real console even if Main throws.
        Console.SetOut(saida)
        Dim codigo As Integer
        Try
            codigo = Exemplo.Program.Main({"DaltanorEncFromPrimavera", definicoes})
        Finally
            Console.SetOut(consola)
        End Try

        ' Two of the three documents succeed and one fails, and the test expects exit code 1 for
        ' that outcome.
        Assert.Equal(1, codigo)
        ' Splitting with RemoveEmptyEntries drops blank lines, so linhas(0) to linhas(2) are the
        ' three per-document results in import order.
        Dim linhas As String() = saida.ToString().Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal("1: Sucesso  FT 1/15 de 2026", linhas(0))
        Assert.Equal("2: Sucesso  FT 1/16 de 2026", linhas(1))
        Assert.StartsWith("3: Erro 3 Documento com ID 3 não tem documento de equivalência.", linhas(2))
        Assert.Equal(1, Query("select 1 from sys_log where tipo = 'Warning' and texto = 'Importação terminada: 3 documentos, 1 com erro.'").Rows.Count)
    End Sub

    <Fact>
    Public Sub Create_GivesDTEmptyForAnUnknownValue_WhoseExtraParamsAcceptValuesAndWhichLogs()
        Prepare()
        ' The enum is given the value 13 by a cast, and the test expects Create to fall back to
        ' DTEmpty for it.
        Dim dp As IDataProvider = New Importer().Create(CType(13, Importer.CustumerProviders))

        Assert.IsType(Of DTEmpty)(dp)
        ' The format "00" pads the index, so i = 1 gives ExtraParam01. All eleven settings must be
        ' accepted even though reading ExtraParam01 back throws.
        Exemplo.Program.Configura(dp, Enumerable.Range(1, 11).Select(Function(i) "ExtraParam" & i.ToString("00") & "=x").ToArray())
        Assert.Throws(Of NotImplementedException)(Function() dp.ExtraParam01)
        dp.SysLog("Fornecedor de dados desconhecido.", isiXGCOCore2017.Logger.LogEntryType.Error)
        Assert.Equal(1, Query("select 1 from sys_log where tipo = 'Error' and texto = 'Fornecedor de dados desconhecido.'").Rows.Count)
    End Sub

End Class
