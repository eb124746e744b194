Imports System.IO.Compression
Imports System.Xml.Linq

''' <summary>Issue 5: MANAGEINVOICE, MANAGEANNULMENT, QUERYTRANSACTIONSTATUS, QUERYTRANSACTIONLIST.</summary>
<Collection("program")>
Public Class ManageTests
    Private ReadOnly services As Services

    Public Sub New(ByVal services As Services)
        Me.services = services
    End Sub

    ''' <summary>
    ''' "T" plus ten upper-case hex digits, e.g. "T3F2A9C01BE", so invoice numbers do not collide on
    ''' the shared NavServer.
    ''' </summary>
    Private Shared Function Unique() As String
        Return "T" & Guid.NewGuid.ToString("N").Substring(0, 10).ToUpper
    End Function

    ''' <summary>The operations of a transaction as sent, from QUERYTRANSACTIONSTATUS ... XML FR OR.</summary>
    Private Shared Function Operations(ByVal o As Olsz, ByVal transactionId As String) As XElement()
        Dim f As String = o.W(transactionId & ".xml")
        o.Run("QUERYTRANSACTIONSTATUS", transactionId, f, "FR", "OR")
        ' Elements are matched by local name, so the namespace of the response does not matter.
        Return XElement.Parse(File.ReadAllText(f)).Descendants().Where(Function(e) e.Name.LocalName = "processingResult").ToArray
    End Function

    Private Shared Function V(ByVal e As XElement, ByVal name As String) As String
        ' The value of the first direct child with that local name, or Nothing when there is none.
        Return e.Elements().FirstOrDefault(Function(c) c.Name.LocalName = name)?.Value
    End Function

    <Fact>
    Public Sub ManageInvoiceSendsAFileAndTheStatusShowsItDone()
        Dim o As New Olsz(services)
        Dim number As String = Unique()
        Dim id As String = o.Send(o.Invoice("szamla.xml", number))
        o.Run("QUERYTRANSACTIONSTATUS", id, o.W("status.txt"), "OR")
        ' A header row, then row 1 with the sent number and DONE.
        Assert.Equal({"index;invoiceNumber;invoiceStatus;message;messageType;validationErrorCode; validationResult", $"1;{number};DONE;;;;;"}, File.ReadAllLines(o.W("status.txt")).Take(2))
        o.Run("MANAGEINVOICE", o.W("szamla.xml"), o.W("valasz.xml"))
        ' With an .xml answer file, the text of the answer is the 12-character transaction id.
        Assert.Matches("^[0-9A-Z]{12}$", XElement.Parse(o.Read("valasz.xml")).Value.Trim)
        ' FR makes the answer the whole ManageInvoiceResponse.
        o.Run("MANAGEINVOICE", o.W("szamla.xml"), o.W("full.xml"), "FR")
        Assert.Equal("ManageInvoiceResponse", XElement.Parse(o.Read("full.xml")).Name.LocalName)
    End Sub

    <Fact>
    Public Sub ManageInvoiceSendsAFolderInNameOrderAndABrokenOneIsAborted()
        Dim o As New Olsz(services)
        o.Invoice("mappa/b.xml", "B-" & Unique())
        ' a.xml is unclosed XML and c.txt is not .xml. Three non-empty rows (a header and two
        ' operations) show that c.txt was not sent, and name order puts a.xml at index 1, ABORTED,
        ' and b.xml at index 2, DONE.
        File.WriteAllText(o.W("mappa/a.xml"), "<InvoiceData><invoiceNumber>nincs lezárva")
        File.WriteAllText(o.W("mappa/c.txt"), "nem XML")
        ' The trailing "/" makes the argument a folder.
        Dim id As String = o.Send(o.W("mappa") & "/")
        o.Run("QUERYTRANSACTIONSTATUS", id, o.W("status.txt"))
        Dim rows As String() = File.ReadAllLines(o.W("status.txt"))
        Assert.Equal(3, rows.Count(Function(r) r.Length > 0))
        Assert.Matches("^1;;ABORTED;.+;technical;SCHEMA_VIOLATION;ERROR;$", rows(1))
        Assert.Equal("2;;DONE;;;;;", rows(2))
        o.Run("QUERYTRANSACTIONSTATUS", id, o.W("status.xml"))
        Assert.Equal("processingResults", XElement.Parse(o.Read("status.xml")).Name.LocalName)
    End Sub

    <Fact>
    Public Sub ManageInvoiceOptionsGzipHashAndOperationFromTheName()
        Dim o As New Olsz(services)
        Dim number As String = Unique()
        Dim sent As String = File.ReadAllText(o.Invoice("alap.xml", number))
        ' The first processingResult of the transaction with GZIP and E-HASH:ab12 set.
        Dim op As XElement = Operations(o, o.Send(o.W("alap.xml"), "GZIP", "E-HASH:ab12"))(0)
        Assert.Equal("true", V(op, "compressedContentIndicator"))
        ' originalRequest is base64 of the gzipped file, which must decompress to the exact text
        ' written.
        Using z As New GZipStream(New MemoryStream(Convert.FromBase64String(V(op, "originalRequest"))), CompressionMode.Decompress), r As New StreamReader(z)
            Assert.Equal(sent, r.ReadToEnd)
        End Using
        o.Run("QUERYINVOICEDATA", "1", number, "OUT", o.W("data.txt"))
        ' The hash given as ab12 is reported upper-cased as AB12 after true.
        Assert.EndsWith(";true;AB12", File.ReadAllLines(o.W("data.txt"))(1))

        Dim ci As String = Unique()
        Dim data As String = Convert.ToBase64String(File.ReadAllBytes(o.Invoice("ci.xml", ci)))
        o.Send(o.W("ci.xml"), "CI")
        o.Run("QUERYINVOICEDATA", "1", ci, "OUT", o.W("ci.txt"))
        ' With CI the row ends with false and the SHA3Hex of the file's base64 text, computed by
        ' the program's own utility.
        Assert.EndsWith(";false;" & OnlineSzamla.Utils.SHA3Hex(data), File.ReadAllLines(o.W("ci.txt"))(1))

        ' Both documents point at number as the original, and their file names end in _MODIFY and
        ' _STORNO.
        o.Send(o.Invoice("szamla_MODIFY.xml", Unique(), original:=number))
        o.Send(o.Invoice("szamla_STORNO.xml", Unique(), original:=number))
        o.Run("QUERYINVOICECHAINDIGEST", "1", number, "OUT", o.W("chain.txt"))
        ' The chain digest is read from chain_dig.txt, derived from the given name. Its second
        ' column must list the three operations in order.
        Assert.Equal({"CREATE", "MODIFY", "STORNO"}, File.ReadAllLines(o.W("chain_dig.txt")).Skip(1).Where(Function(r) r.Length > 0).Select(Function(r) r.Split(";"c)(1)))
    End Sub

    <Fact>
    Public Sub ManageAnnulmentSendsAFileAndAFolder()
        Dim o As New Olsz(services)
        Dim annul As String = "<InvoiceAnnulment xmlns=""http://schemas.nav.gov.hu/OSA/3.0/annul""><annulmentReference>{0}</annulmentReference>" &
            "<annulmentTimestamp>2021-03-02T10:00:00.000Z</annulmentTimestamp><annulmentCode>ERRATIC_DATA</annulmentCode><annulmentReason>Hibás adat</annulmentReason></InvoiceAnnulment>"
        Directory.CreateDirectory(o.W("annul"))
        File.WriteAllText(o.W("annul/1.xml"), String.Format(annul, "A-1"))
        File.WriteAllText(o.W("annul/2.xml"), String.Format(annul, "A-2"))
        o.Run("MANAGEANNULMENT", o.W("annul/1.xml"), o.W("egy.txt"))
        ' The id is on the second line of the text answer.
        Dim id As String = File.ReadAllLines(o.W("egy.txt"))(1)
        Assert.Equal({"DONE"}, Operations(o, id).Select(Function(e) V(e, "invoiceStatus")))
        o.Run("MANAGEANNULMENT", o.W("annul") & "/", o.W("mappa.xml"))
        ' The text of the .xml answer is the transaction id of the folder send.
        o.Run("QUERYTRANSACTIONSTATUS", XElement.Parse(o.Read("mappa.xml")).Value.Trim, o.W("status.txt"), "OR")
        ' Files go in name order, so index 1 is A-1 and index 2 is A-2.
        Assert.Equal({"1;A-1;DONE;;;;;", "2;A-2;DONE;;;;;"}, File.ReadAllLines(o.W("status.txt")).Skip(1).Take(2))
    End Sub

    <Fact>
    Public Sub QueryTransactionListFindsTheTransactionsOfTheRange()
        Dim o As New Olsz(services)
        Dim from As String = DateTime.UtcNow.AddSeconds(-1).ToString("yyyy-MM-dd'T'HH:mm:ss.fff'Z'")
        Dim id As String = o.Send(o.Invoice("szamla.xml", Unique()))
        Dim range As String = from & "/" & DateTime.UtcNow.AddSeconds(1).ToString("yyyy-MM-dd'T'HH:mm:ss.fff'Z'")
        o.Run("QUERYTRANSACTIONLIST", "1", range, o.W("lista.txt"))
        Assert.Equal({"currentPage;availablePage", "1;1"}, File.ReadAllLines(o.W("lista.txt")).Take(2))
        ' The transactions are written to a second file, the answer name with _tran added.
        Assert.Contains(File.ReadAllLines(o.W("lista_tran.txt")), Function(r) r.StartsWith(id & ";"))
        o.Run("QUERYTRANSACTIONLIST", "1", range, o.W("lista.xml"))
        Assert.Contains(XElement.Parse(o.Read("lista.xml")).Descendants(), Function(e) e.Name.LocalName = "transactionId" AndAlso e.Value = id)
        ' A 2020 range holds no transactions: availablePage is 0 and no _tran file is written.
        o.Run("QUERYTRANSACTIONLIST", "1", "2020-02-01T06:46:42.000Z/2020-02-01T12:46:42.000Z", o.W("ures.txt"))
        Assert.Equal({"currentPage;availablePage", "1;0"}, File.ReadAllLines(o.W("ures.txt")).Take(2))
        Assert.False(File.Exists(o.W("ures_tran.txt")))
    End Sub
End Class
