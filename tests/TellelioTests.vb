Imports elveVo
Imports Exemplo.Program
Imports lanreTo
Imports Xunit

''' <summary>The provider that imports the shop system's documents from its database.</summary>
Public Class TellelioTests

    Public Sub New()
        Prepare()
        ' Customer number 10 and article numbers 50 and 51 are already used, so the test expects
        ' the new customer to get number 11 and the new article number 52.
        Exec("insert into clientes (numero, codigo, nome, vendedor) values (10, 'CB', 'Cliente base', 'V1')")
        Exec("insert into artigos (numero, codigo, nome) values (50, 'ABV', 'Base vendas'), (51, 'ABC', 'Base compras')")
        Exec("insert into series (tipodoc, serie) values ('FT', 1)")
        ' The shop's third party C012 is expected to become ERP customer '12', taking its name,
        ' NIF and locality from this row.
        Exec("insert into terceiros (codigo, nome, telefone, morada, n_contribuinte, localidade, codigopostal) values " &
             "('C012', 'Loja Centro', '222000111', 'Rua Direita 5', '503', 'Braga', '4700')")
        ' FA 1/100 has a line discount of 10. GT 1/7 has a type that gets no equivalence below.
        Exec("insert into documentos (tipo, serie, numero, data, cliente, desconto_linhas) values " &
             "('FA', 1, 100, '2026-03-05 10:30', 'C012', 10), ('GT', 1, 7, '2026-03-06 09:00', 'C012', 0)")
        Exec("insert into linhas (tipo, serie, numero, linha, ref, ref_fabricante, descritivo, cor, estacao, pr_unit, quant, txiva, codintrastat) values " &
             "('FA', 1, 100, 1, 'R1', 'M1', 'Camisa', 'Azul', 'Verão', 20, 2, 23, '6205'), " &
             "('GT', 1, 7, 1, 'R1', 'M1', 'Camisa', 'Azul', 'Verão', 20, 1, 23, '6205')")
    End Sub

    <Fact>
    Public Sub ImportsAShopDocumentWithItsNumberCreatingCustomerAndArticle()
        ' Only FA has an equivalence (to FT). ExtraParam01 lists both FA and GT, so GT is offered
        ' for import but fails. The sector expected below, LJV, comes through ExtraParam10.
        Dim dp As IDataProvider = Abre(Importer.CustumerProviders.TellelioComprasVendas, "DocumentosEquivalencias=",
            "DocumentosEquivalencias=FA,1,,S;FT,1,,S,N,N", "ExtraParam01=FA;GT", "ExtraParam02=", "ExtraParam03=W1", "ExtraParam05=CB",
            "ExtraParam06=FB", "ExtraParam07=ABV", "ExtraParam08=ABC", "ExtraParam09=", "ExtraParam10=I,LJI;V,LJV", "ExtraParam11=M4",
            "DataSource=" & GcHlpDb.mDbServer, "Book=" & GcHlpDb.mDbDataBase, "User=" & GcHlpDb.mDbUserId, "Password=" & GcHlpDb.mDbPassword)

        ' The list is read before any import, and its rows 0 and 1 are expected to be FA and GT in
        ' that order.
        Dim lista As DataTable = dp.DocumentosParaImportar
        Dim fatura As IsiDocComercial = Importa(dp, lista.Rows(0)("Id"))
        Dim guia As IsiDocComercial = Importa(dp, lista.Rows(1)("Id"))
        ' The list is read again after the imports. Only GT is expected to remain, since FA is
        ' recorded in tellelio_historico with estado 1.
        Dim depois As DataTable = dp.DocumentosParaImportar
        dp.ConnectionsClose()

        Assert.True(Sucesso(fatura.Res), fatura.Res.Mensagem)
        ' The FT is expected to keep the shop's number 100 rather than take the next number of the
        ' series, with vendedor V1 taken from the base customer CB.
        Assert.Equal(1, Query("select 1 from gc_cab where tpdoc = 'FT' and serie = 1 and nnumdoc = 100 and ano = 2026 and sector = 'LJV' and terceiro = '12' and vendedor = 'V1'").Rows.Count)
        ' The description joins descritivo and estacao ("Camisa" + "Verão"), and txdesc takes the
        ' document's desconto_linhas of 10.
        Assert.Equal(1, Query("select 1 from gc_lin where tpdocum = 'FT' and artigo = 'R1' and descr = 'Camisa Verão' and quant = 2 and prunit = 20 and txdesc = 10").Rows.Count)
        Assert.Equal(1, Query("select 1 from clientes where numero = 11 and codigo = '12' and nome = 'Loja Centro' and ncontrib = '503' and local = 'Braga'").Rows.Count)
        ' codbarra is expected to equal the new article's number, 52, and codpauta to equal the
        ' line's codintrastat.
        Assert.Equal(1, Query("select 1 from artigos where numero = 52 and codigo = 'R1' and codbarra = '52' and nome = 'Camisa Verão' and codpauta = '6205'").Rows.Count)
        Assert.Equal(1, Query("select 1 from tellelio_historico where tipo = 'FA' and serie = 1 and numero = 100 and estado = 1 and dttipo = 'FT' and dtserie = 1 and dtano = 2026 and dtnumero = 100").Rows.Count)
        Assert.Equal(String.Format("Documento com ID {0} não tem documento de equivalência. Não foi processado.", "GT-1-7"), guia.Res.Mensagem)
        ' The GT Id is built as tipo-serie-numero, here "GT-1-7".
        Assert.Equal({"GT-1-7"}, depois.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Id"))).ToArray())
    End Sub

End Class
