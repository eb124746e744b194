Imports System.Xml.Linq

''' <summary>Issue 6: QUERYINVOICECHECK, QUERYINVOICEDATA, QUERYINVOICEDIGEST, QUERYINVOICECHAINDIGEST.</summary>
<Collection("program")>
Public Class QueryTests
    Private ReadOnly services As Services
    Private ReadOnly supplier, customer As Olsz
    ''' <summary>
    ''' Each instance gets its own invoice number: "Q" plus the first 10 hex digits of a new GUID,
    ''' upper-cased (for example "Q3F9A0C12B7"). The modification is sent as that number plus "-M",
    ''' so queries by number find only this instance's pair.
    ''' </summary>
    Private ReadOnly number As String = "Q" & Guid.NewGuid.ToString("N").Substring(0, 10).ToUpper
    ''' <summary>An issue date of this test's own (the stand-in keeps every invoice of the run; the others use 2021-03-01).</summary>
    Private Shared days As Integer
    ''' <summary>
    ''' Interlocked.Increment gives each instance its own day after 2022-01-01, even when instances
    ''' are built at the same time: the first gets 2022-01-02, the next 2022-01-03. The digest test
    ''' queries just this one day, so it finds only this instance's two invoices.
    ''' </summary>
    Private ReadOnly day As String = New DateTime(2022, 1, 1).AddDays(Threading.Interlocked.Increment(days)).ToString("yyyy-MM-dd")

    ''' <summary>A base invoice and a _MODIFY of it, from the supplier to the customer.</summary>
    Public Sub New(ByVal services As Services)
        Me.services = services
        supplier = New Olsz(services)
        customer = New Olsz(services, Olsz.Customer)
        ' The base invoice has to go first, because the modification names it through its last
        ' argument. xUnit builds a new instance for each test, so every test sends and queries its
        ' own pair.
        supplier.Send(supplier.Invoice("alap.xml", number, day))
        supplier.Send(supplier.Invoice("alap_MODIFY.xml", number & "-M", day, number))
    End Sub

    <Fact>
    Public Sub QueryInvoiceCheckFindsTheInvoiceBothWays()
        ' Arguments are "1", the invoice number, the direction and the output file. A .txt output
        ' is semicolon-separated, with a header row and then one row per answer.
        supplier.Run("QUERYINVOICECHECK", "1", number, "OUT", supplier.W("out.txt"))
        Assert.Equal({"isFoundInvoice;message", "True;Beküldött számla"}, File.ReadAllLines(supplier.W("out.txt")).Take(2))
        ' "IN:" plus a tax number asks from the inbound side. With a .xml output the answer's last
        ' element holds the found flag.
        customer.Run("QUERYINVOICECHECK", "1", number, "IN:12345678", customer.W("in.xml"))
        Assert.Equal("true", XElement.Parse(customer.Read("in.xml")).Elements().Last.Value)
        ' The customer's client asking OUT does not find the supplier's invoice, so the second row
        ' reports False.
        customer.Run("QUERYINVOICECHECK", "1", number, "OUT", customer.W("nincs.txt"))
        Assert.Equal("False;Számla nem található", File.ReadAllLines(customer.W("nincs.txt"))(1))
    End Sub

    <Fact>
    Public Sub QueryInvoiceDataWritesTheResultAndTheInvoice()
        ' With the extra "GIX" argument the invoice itself is also written beside the output, as
        ' data_xml.xml.
        supplier.Run("QUERYINVOICEDATA", "1", number, "OUT", supplier.W("data.txt"), "GIX")
        Dim rows As String() = File.ReadAllLines(supplier.W("data.txt"))
        Assert.Equal("invoiceNumber;insdate;insCusUser;source;transactionId;index;originalRequestVersion;compressedContentIndicator;electronicInvoiceHash", rows(0))
        ' The row must hold the number, a UTC insdate, a 12-character transaction id, index 1,
        ' request version 3.0, compressed false and an empty hash as the last field.
        Assert.Matches($"^{number};\d{{4}}-.+Z;tesztelek01;MGM;[0-9A-Z]{{12}};1;3.0;false;$", rows(1))
        ' XElement.Load drops insignificant whitespace, so the returned invoice has to match the
        ' sent file only in content.
        Assert.Equal(XElement.Load(supplier.W("alap.xml")).ToString, XElement.Load(supplier.W("data_xml.xml")).ToString)
        customer.Run("QUERYINVOICEDATA", "1", number, "IN:12345678", customer.W("data.xml"), "GIX")
        Assert.Contains(XElement.Parse(customer.Read("data.xml")).Descendants(), Function(e) e.Name.LocalName = "invoiceDataResult")
        Assert.Equal(number, XElement.Load(customer.W("data_xml.xml")).Elements().First.Value)
        ' A PARAMS file of key=value lines can take the place of the invoice number. Here it asks
        ' for the modification, inbound, by supplier tax number.
        File.WriteAllText(customer.W("PARAMS.TXT"), $"invoiceNumber={number}-M" & vbNewLine & "invoiceDirection=INBOUND" & vbNewLine & "supplierTaxNumber=12345678")
        customer.Run("QUERYINVOICEDATA", "1", customer.W("PARAMS.TXT"), "IN", customer.W("params.txt"))
        Assert.StartsWith(number & "-M;", File.ReadAllLines(customer.W("params.txt"))(1))
        ' For a number that was never sent, the output file is empty and no _xml.xml file appears.
        supplier.Run("QUERYINVOICEDATA", "1", "SOHA-" & number, "OUT", supplier.W("soha.txt"), "GIX")
        Assert.Equal("", supplier.Read("soha.txt"))
        Assert.False(File.Exists(supplier.W("soha_xml.xml")))
    End Sub

    <Fact>
    Public Sub QueryInvoiceDigestListsTheIssueDateRange()
        ' Dotted keys name the request fields. dateFrom and dateTo are both this instance's day,
        ' so exactly one page is expected.
        File.WriteAllText(supplier.W("PARAMS.TXT"), $"mandatoryQueryParams.invoiceIssueDate.dateFrom={day}" & vbNewLine & $"mandatoryQueryParams.invoiceIssueDate.dateTo={day}")
        ' Here the direction comes before the PARAMS file. Paging goes to digest.txt, and the
        ' digest rows go to digest_dig.txt.
        supplier.Run("QUERYINVOICEDIGEST", "1", "OUT", supplier.W("PARAMS.TXT"), supplier.W("digest.txt"))
        Assert.Equal({"currentPage;availablePage", "1;1"}, File.ReadAllLines(supplier.W("digest.txt")).Take(2))
        ' Blank lines are dropped, so rows(1) is the base invoice (CREATE) and rows(2) is the
        ' modification.
        Dim rows As String() = File.ReadAllLines(supplier.W("digest_dig.txt")).Where(Function(r) r.Length > 0).ToArray
        Assert.StartsWith("invoiceNumber;invoiceOperation;invoiceCategory;invoiceIssueDate;supplierTaxNumber", rows(0))
        Assert.Contains($"{number};CREATE;NORMAL;{day};12345678;Teszt Szállító Kft.;87654321;Teszt Vevő Bt.;", rows(1))
        Assert.Contains($"{number}-M;MODIFY;", rows(2))
        ' The direction is accepted in lower case too.
        supplier.Run("QUERYINVOICEDIGEST", "1", "out", supplier.W("PARAMS.TXT"), supplier.W("kisbetu.txt"))
        Assert.Equal("1;1", File.ReadAllLines(supplier.W("kisbetu.txt"))(1))
        ' The inbound digest adds the supplier's tax number to the same date range, and it must
        ' return both invoices.
        File.WriteAllText(customer.W("PARAMS.TXT"), File.ReadAllText(supplier.W("PARAMS.TXT")) & vbNewLine & "additionalQueryParams.taxNumber=12345678")
        customer.Run("QUERYINVOICEDIGEST", "1", "IN", customer.W("PARAMS.TXT"), customer.W("digest.xml"))
        Assert.Equal(2, XElement.Parse(customer.Read("digest.xml")).Descendants().Count(Function(e) e.Name.LocalName = "invoiceDigest"))
        ' For a range with no invoices the answer is one page holding nothing ("1;0"), and no _dig
        ' file is written.
        File.WriteAllText(supplier.W("PARAMS.TXT"), "mandatoryQueryParams.invoiceIssueDate.dateFrom=2000-01-01" & vbNewLine & "mandatoryQueryParams.invoiceIssueDate.dateTo=2000-01-02")
        supplier.Run("QUERYINVOICEDIGEST", "1", "OUT", supplier.W("PARAMS.TXT"), supplier.W("ures.txt"))
        Assert.Equal("1;0", File.ReadAllLines(supplier.W("ures.txt"))(1))
        Assert.False(File.Exists(supplier.W("ures_dig.txt")))
    End Sub

    <Fact>
    Public Sub QueryInvoiceChainDigestListsTheBaseAndItsModification()
        ' The chain is asked for by the base number. As with the digest, paging goes to chain.txt
        ' and the chain rows go to chain_dig.txt.
        supplier.Run("QUERYINVOICECHAINDIGEST", "1", number, "OUT", supplier.W("chain.txt"))
        Assert.Equal({"currentPage;availablePage", "1;1"}, File.ReadAllLines(supplier.W("chain.txt")).Take(2))
        Dim rows As String() = File.ReadAllLines(supplier.W("chain_dig.txt")).Where(Function(r) r.Length > 0).ToArray
        Assert.Equal("invoiceNumber;invoiceOperation;supplierTaxNumber;customerTaxNumber;insDate;originalRequestVersion;originalInvoiceNumber;modificationIndex", rows(0))
        ' The modification row ends with request version 3.0, the base invoice number and
        ' modification index 1.
        Assert.EndsWith($";3.0;{number};1", rows(2))
        Assert.StartsWith($"{number}-M;MODIFY;12345678;87654321;", rows(2))
        customer.Run("QUERYINVOICECHAINDIGEST", "1", number, "IN:12345678", customer.W("chain.xml"))
        ' From the inbound side, the chain also holds two elements: the base and its modification.
        Assert.Equal(2, XElement.Parse(customer.Read("chain.xml")).Descendants().Count(Function(e) e.Name.LocalName = "invoiceChainElement"))
    End Sub
End Class
