Imports System.IO
Imports elveVo
Imports Exemplo.Program
Imports lanreTo
Imports Xunit

''' <summary>The providers that import Quavivo text files against an ERP order.</summary>
Public Class QuavivoTests

    Private ReadOnly mPasta As String = Pasta()
    Private ReadOnly mFicheiro As String = "XENC01000001" & Today.Year & ".TXT"

    Public Sub New()
        Prepare()
        Exec("insert into clientes (codigo, nome, ncontrib) values ('C1', 'Cliente 1', '501')")
        Exec("insert into fornecedores (codigo, nome, ncontrib) values ('F1', 'Fornecedor 1', '502')")
        Exec("insert into artigos (codigo, nome) values ('A1', 'Artigo 1'), ('A2', 'Artigo 2')")
        Exec("insert into stocks (artigo, armazem, quantidade) values ('A1', 'W1', 100), ('A2', 'W1', 100)")
        Exec("insert into caltavo_localizacoes (local) values ('')")
        Exec("insert into series (tipodoc, serie) values ('ENC', 1), ('FT', 1), ('VFA', 1)")
    End Sub

    ''' <summary>The file for order ENC 1/1: the third party (A), the origin type (T) and one line (P).</summary>
    Private Sub Ficheiro(terceiro As String, nif As String, artigo As String, quantidade As Integer)
        Dim campos As Func(Of String(), String) = Function(c) """" & String.Join(""",""", c) & """"
        File.WriteAllLines(Path.Combine(mPasta, mFicheiro), {
            campos({"A", "Nome", "", "", "Rua", "4000", "Porto", "PT", "", terceiro, "", "", "", "", nif}),
            campos({"T", "ENC"}),
            campos({"P", "", "", "", artigo, "Descrição", "", "", "", "", "", "UN", "", "3", "0", "", quantidade.ToString()})})
    End Sub

    Private Function ImportaFicheiro(tipo As Importer.CustumerProviders, destino As String, equivalencia As String, terceiro As String) As IsiDocComercial
        Dim dp As IDataProvider = Abre(tipo, "DataSource=" & mPasta, "InitialCatalog=*.TXT", "ExtraParam01=" & terceiro,
                                       "ExtraParam02=" & destino, "ExtraParam03=W9", "DocumentosEquivalencias=" & equivalencia)
        Dim doc As IsiDocComercial = Importa(dp, dp.DocumentosParaImportar.Rows(0)("Id"))
        dp.ConnectionsClose()
        Return doc
    End Function

    <Fact>
    Public Sub Vendas_MakesTheSaleFromTheOrderAndLowersIt()
        Grava("ENC", 2, "C1", LinhaDe("A1", "W1", 10, 4))
        Ficheiro("C1", "501", "A1", 6)

        Dim doc As IsiDocComercial = ImportaFicheiro(Importer.CustumerProviders.QuavivoVendas, "FT,1,LOJA,S,N", "ENC,,,S;FT,1,LOJA,S,N,N", "C1")

        Assert.True(Sucesso(doc.Res), doc.Res.Mensagem)
        Assert.Equal(1, Query("select 1 from gc_cab where tpdoc = 'FT' and tipoterceiro = 2 and terceiro = 'C1' and sector = 'LOJA'").Rows.Count)
        Assert.Equal(1, Query("select 1 from gc_lin where tpdocum = 'FT' and artigo = 'A1' and quant = 6 and prunit = 4 and armazem = 'W1'").Rows.Count)
        Assert.Equal(4.0, Query("select quant from gc_lin where tpdocum = 'ENC'").Rows(0)(0))
        Assert.Equal(-6.0, Query("select quantidade from caltavo_local_exist where artigo = 'A1' and armazem = 'W1'").Rows(0)(0))
        Assert.Equal({mFicheiro & "_BAK"}, Ficheiros(mPasta))
    End Sub

    <Fact>
    Public Sub Compras_MakesThePurchaseForTheSupplier()
        Grava("ENC", 1, "F1", LinhaDe("A1", "W1", 10, 4))
        Ficheiro("F1", "502", "A1", 10)

        Dim doc As IsiDocComercial = ImportaFicheiro(Importer.CustumerProviders.QuavivoCompras, "VFA,1,COMPRAS,S,N", "ENC,,,C;VFA,1,,S,N,N", "F1")

        Assert.True(Sucesso(doc.Res), doc.Res.Mensagem)
        Assert.Equal(1, Query("select 1 from gc_cab where tpdoc = 'VFA' and tipoterceiro = 1 and terceiro = 'F1'").Rows.Count)
        Assert.Equal(1, Query("select 1 from gc_lin where tpdocum = 'VFA' and artigo = 'A1' and quant = 10").Rows.Count)
        Assert.Equal(-1, Query("select convertido from gc_cab where tpdoc = 'ENC'").Rows(0)(0))
        Assert.Equal({mFicheiro & "_BAK"}, Ficheiros(mPasta))
    End Sub

    <Fact>
    Public Sub Vendas_AnArticleNotOnTheOrderIsAnErrorAndTheFileIsPutBack()
        Grava("ENC", 2, "C1", LinhaDe("A1", "W1", 10, 4))
        Ficheiro("C1", "501", "A2", 1)

        Dim doc As IsiDocComercial = ImportaFicheiro(Importer.CustumerProviders.QuavivoVendas, "FT,1,LOJA,S,N", "ENC,,,S;FT,1,LOJA,S,N,N", "C1")

        Assert.Equal("Artigo < A2 > indicado na linha 0, não existe no documento origem.", doc.Res.Mensagem)
        Assert.Equal({mFicheiro}, Ficheiros(mPasta))
        Assert.Equal(0, Query("select 1 from gc_cab where tpdoc = 'FT'").Rows.Count)
    End Sub

End Class
