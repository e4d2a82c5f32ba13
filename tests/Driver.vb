Imports elveVo
Imports lanreTo
Imports Xunit

''' <summary>
''' Providers as the example program makes them: built with Importer.Create, set from
''' Property=Value lines through the program's Configura, pointed at the test database and opened.
''' </summary>
Public Module Driver

    Public Function Abre(tipo As Importer.CustumerProviders, ParamArray definicoes As String()) As IDataProvider
        Dim dp As IDataProvider = New Importer().Create(tipo)
        Dim ligacao As String() = {"BDServer=" & GcHlpDb.mDbServer, "BDDataBase=" & GcHlpDb.mDbDataBase,
                                   "BDUser=" & GcHlpDb.mDbUserId, "BDPassword=" & GcHlpDb.mDbPassword}
        Exemplo.Program.Configura(dp, ligacao.Concat(definicoes).ToArray())
        Assert.True(Exemplo.Program.Sucesso(dp.ConnectionsOpen()))
        Return dp
    End Function

End Module
