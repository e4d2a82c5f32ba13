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

    ''' <summary>Every listed document in one run, in file-name order, as the program imports them; then the close.</summary>
    Public Function ImportaTodos(dp As IDataProvider) As IsiDocComercial()
        Dim docs As IsiDocComercial() = dp.DocumentosParaImportar.Rows.Cast(Of DataRow).OrderBy(Function(r) CStr(r("FileName"))) _
            .Select(Function(r) Exemplo.Program.Importa(dp, r("Id"))).ToArray()
        dp.ConnectionsClose()
        Return docs
    End Function

    ''' <summary>The program's steps for one listed document up to DocumentoImportar, leaving the rest to the test.</summary>
    Public Function AteImportar(dp As IDataProvider, id As String) As IsiDocComercial
        dp.DocumentoEmProcessamento(id)
        Dim doc As IsiDocComercial = dp.DocumentoParaImportar(id)
        dp.DocumentoPreProcessar(doc)
        dp.DocumentoImportar(doc)
        Return doc
    End Function

End Module
