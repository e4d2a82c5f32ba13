Imports System.IO
Imports elveVo
Imports Exemplo.Program
Imports lanreTo
Imports Xunit

''' <summary>The providers that read invoices from XML: the shop's invoice files and a SAF-T file.</summary>
Public Class XmlInvoiceTests

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test reads from its own empty folder.
    ''' </summary>
    Private ReadOnly mPasta As String = Pasta()

    Public Sub New()
        Prepare()
        ' Customers use numbers 1 and 2 and articles 5 to 8, so the first new customer is expected
        ' at number 3 and the first new article at number 9.
        Exec("insert into clientes (numero, codigo, nome, ncontrib) values (1, 'C0', 'Cliente base', ''), (2, 'C1', 'Cliente 1', '501')")
        Exec("insert into artigos (numero, codigo, nome, iva) values (5, 'BASE', 'Artigo base', 23), (6, 'AJ', 'Ajuste', 0), (7, 'P1', 'Prod 1', 23), (8, 'P2', 'Prod 2', 23)")
        Exec("insert into series (tipodoc, serie) values ('FT', 1)")
    End Sub

    Private Shared Function AbreXml(tipo As Importer.CustumerProviders, equivalencia As String, ParamArray definicoes As String()) As IDataProvider
        ' The shared settings come first and the caller's settings are appended after them. AJ in
        ' ExtraParam05 is the article the SAF-T test expects on its adjustment line.
        Return Abre(tipo, {"ExtraParam01=BASE", "ExtraParam02=C0", "ExtraParam03=W1", "ExtraParam04=PORTES", "ExtraParam05=AJ",
                           "ExtraParam07=", "DocumentosEquivalencias=" & equivalencia}.Concat(definicoes).ToArray())
    End Function

    ''' <summary>One invoice of the shop: one product for customer K100, who is not in the ERP.</summary>
    Private Sub Fatura(tipo As String)
        ' TaxNumber starts with ": ", and the test expects ncontrib '509999999' without that
        ' prefix. PriceGross 12.30 at TaxRate 0.23 is expected to become a net unit price of 12.30
        ' / 1.23 = 10.
        File.WriteAllText(Path.Combine(mPasta, "R-1.xml"),
            "<Invoice><Meta><DocumentType>" & tipo & "</DocumentType></Meta>" &
            "<TaxNumberCustomer><TaxNumber>: 509999999</TaxNumber></TaxNumberCustomer>" &
            "<CustomerNumber><CustomerNumberValue>K100</CustomerNumberValue></CustomerNumber>" &
            "<DateInvoice><Date>2026-03-05</Date></DateInvoice>" &
            "<InvoiceNumber><InvoiceNumberValue>R-1</InvoiceNumberValue></InvoiceNumber>" &
            "<AddressInvoice><Address><CompanyName>Loja X</CompanyName><Street>Rua Nova</Street><HouseNumber>1</HouseNumber>" &
            "<City>Porto</City><PostCode>4000</PostCode><Country>PT</Country></Address></AddressInvoice>" &
            "<Item><ItemData type=""product"" id=""1""><ItemKind>Caneca</ItemKind><DisplayNumber>CAN01</DisplayNumber>" &
            "<Pricing><PriceGross>12.30</PriceGross><TaxValue>2.30</TaxValue><TaxRate>0.23</TaxRate></Pricing></ItemData></Item></Invoice>")
    End Sub

    Private Function DraroFen() As IDataProvider
        ' RECHNUNG is the only source type with an equivalence, so a "Gutschrift" invoice has
        ' none.
        Return AbreXml(Importer.CustumerProviders.DraroFen, "RECHNUNG,,,S;FT,1,LOJA,S,N,N", "DataSource=" & mPasta, "InitialCatalog=*.xml")
    End Function

    <Fact>
    Public Sub DraroFen_ImportsAnInvoiceCreatingItsCustomerAndArticleFromTheBases()
        Fatura("Rechnung")
        Dim dp As IDataProvider = DraroFen()

        Dim doc As IsiDocComercial = Importa(dp, dp.DocumentosParaImportar.Rows(0)("Id"))
        dp.ConnectionsClose()

        Assert.True(Sucesso(doc.Res), doc.Res.Mensagem)
        ' TipoMovimento follows the S in the equivalence string.
        Assert.Equal("S", doc.Header.TipoMovimento)
        ' The address is expected as Street and HouseNumber joined by a space: "Rua Nova 1".
        Assert.Equal(1, Query("select 1 from clientes where numero = 3 and codigo = 'K100' and nome = 'Loja X' and ncontrib = '509999999' and morada = 'Rua Nova 1'").Rows.Count)
        Assert.Equal(1, Query("select 1 from artigos where numero = 9 and codigo = 'CAN01' and nome = 'Caneca'").Rows.Count)
        ' processo is expected to hold the shop's invoice number, R-1.
        Assert.Equal(1, Query("select 1 from gc_cab where tpdoc = 'FT' and nnumdoc = 1 and terceiro = 'K100' and sector = 'LOJA' and processo = 'R-1'").Rows.Count)
        Assert.Equal(1, Query("select 1 from gc_lin where tpdocum = 'FT' and artigo = 'CAN01' and prunit = 10 and iva = 23 and armazem = 'W1'").Rows.Count)
        ' After success, the file is renamed with the _BAK suffix.
        Assert.Equal({"R-1.xml_BAK"}, Ficheiros(mPasta))
    End Sub

    <Fact>
    Public Sub DraroFen_AnInvoiceTypeWithoutEquivalenceIsAnErrorAndTheFileIsPutBack()
        Fatura("Gutschrift")
        Dim dp As IDataProvider = DraroFen()

        Dim id As String = dp.DocumentosParaImportar.Rows(0)("Id")
        Dim doc As IsiDocComercial = Importa(dp, id)
        dp.ConnectionsClose()

        Assert.Equal(String.Format("Documento com ID {0} não tem documento de equivalência. Não foi processado.", id), doc.Res.Mensagem)
        ' After a failure, the file stays under its own name.
        Assert.Equal({"R-1.xml"}, Ficheiros(mPasta))
        ' No header is written at all when the type has no equivalence.
        Assert.Equal(0, Query("select 1 from gc_cab").Rows.Count)
    End Sub

    Private Shared Function Invoice(numero As String, estado As String, cliente As String, produto As String, valor As String, total As String) As String
        ' Each invoice has one line with quantity 1. valor is the line's CreditAmount, which is
        ' net of VAT, and total is the document's GrossTotal.
        Return "<Invoice><InvoiceNo>" & numero & "</InvoiceNo><DocumentStatus><InvoiceStatus>" & estado & "</InvoiceStatus></DocumentStatus>" &
            "<InvoiceDate>2026-03-05</InvoiceDate><InvoiceType>FT</InvoiceType><CustomerID>" & cliente & "</CustomerID>" &
            "<Line><LineNumber>1</LineNumber><ProductCode>" & produto & "</ProductCode><ProductDescription>Produto</ProductDescription>" &
            "<Quantity>1</Quantity><CreditAmount>" & valor & "</CreditAmount><Tax><TaxPercentage>23.00</TaxPercentage></Tax></Line>" &
            "<DocumentTotals><GrossTotal>" & total & "</GrossTotal></DocumentTotals></Invoice>"
    End Function

    <Fact>
    Public Sub MeldenoSaft_ImportsEachInvoiceWithItsNumberAdjustsTotalsAndDeletesCancelledOnes()
        Dim saft As String = Path.Combine(mPasta, "saft.xml")
        ' FT A/1: 100 × 1.23 = 123.00 against a gross total of 123.50, which leaves a 0.50
        ' difference. FT A/10: 50 × 1.23 = 61.50, which matches exactly. FT A/11 has status A.
        ' Customer 2's NIF 502 is not in the ERP.
        File.WriteAllText(saft, "<?xml version=""1.0"" encoding=""UTF-8""?><AuditFile xmlns=""urn:OECD:StandardAuditFile-Tax:PT_1.04_01""><MasterFiles>" &
            "<Customer><CustomerID>1</CustomerID><CustomerTaxID>501</CustomerTaxID><CompanyName>Cliente 1</CompanyName></Customer>" &
            "<Customer><CustomerID>2</CustomerID><CustomerTaxID>502</CustomerTaxID><CompanyName>Novo</CompanyName></Customer>" &
            "</MasterFiles><SourceDocuments><SalesInvoices>" &
            Invoice("FT A/1", "N", "1", "P1", "100.00", "123.50") & Invoice("FT A/10", "N", "2", "P2", "50.00", "61.50") &
            Invoice("FT A/11", "A", "1", "P1", "10.00", "12.30") & "</SalesInvoices></SourceDocuments></AuditFile>")
        Dim dp As IDataProvider = AbreXml(Importer.CustumerProviders.MeldenoSaft, "FT,,,S;FT,1,LOJA,S,N,N", "DataSource=" & saft)

        Dim docs As New List(Of IsiDocComercial)
        ' Every listed invoice is imported, in list order, so docs(2) below is FT A/11.
        For Each r As DataRow In dp.DocumentosParaImportar.Rows
            docs.Add(Importa(dp, r("Id")))
        Next
        dp.ConnectionsClose()

        Assert.All(docs, Sub(d) Assert.True(Sucesso(d.Res), d.Res.Mensagem))
        Dim api = NovaApi() : Dim rr = New DocumentoComercial(api).Delete("FT", 11, 1, 2026)
        ' Only numbers 1 and 10 are expected to remain, with no header left for 11 from the
        ' cancelled FT A/11.
        Dim cab As DataTable = Query("select nnumdoc, terceiro, ncontrib, totaldoc from gc_cab order by nnumdoc")
        ' The document number is expected to be the part of InvoiceNo after the slash, so FT A/10
        ' becomes 10 rather than the next number in the series.
        Assert.Equal({1L, 10L}, cab.Rows.Cast(Of DataRow).Select(Function(r) CLng(r("nnumdoc"))).ToArray())
        ' Customer 1 has NIF 501 and is expected to match C1. Customer 2's NIF 502 matches no one,
        ' so the base customer C0 is expected instead.
        Assert.Equal({"C1", "C0"}, cab.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("terceiro"))).ToArray())
        ' The header still carries the file's NIF, 502, even on the base customer.
        Assert.Equal("502", cab.Rows(1)("ncontrib"))
        ' Totals are expected to equal the file's GrossTotal values, 123.50 and 61.50.
        Assert.Equal({123.5, 61.5}, cab.Rows.Cast(Of DataRow).Select(Function(r) CDbl(r("totaldoc"))).ToArray())
        Dim lns As DataTable = Query("select nnumdoc, artigo, prunit, iva from gc_lin order by nnumdoc, numlinha")
        ' An AJ line at 0.50 with VAT 0 is expected to close the 123.50 − 123.00 gap, and only on
        ' invoice 1. Prepare's pt-PT culture is why the value prints as 0,5.
        Assert.Equal({"1 P1 100 23", "1 AJ 0,5 0", "10 P2 50 23"}, lns.Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray)).ToArray())
        ' The cancelled invoice is expected to be reported as a created document with direction D
        ' and number 11.
        Assert.Equal("D", docs(2).DocsCriados(0).DirecaoMovimento)
        Assert.Equal(11, docs(2).DocsCriados(0).Numero)
    End Sub

End Class
