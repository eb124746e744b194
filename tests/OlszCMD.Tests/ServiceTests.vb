Imports System.Xml.Linq

''' <summary>Issue 4: the service client core, TOKENEXCHANGE and QUERYTAXPAYER.</summary>
<Collection("program")>
Public Class ServiceTests
    Private ReadOnly services As Services

    Public Sub New(ByVal services As Services)
        Me.services = services
    End Sub

    <Fact>
    Public Sub TokenExchangeWritesTheDecodedToken()
        Dim o As New Olsz(services)
        ' With only an output file, the .txt holds a header row and then the decoded token of at
        ' least 16 alphanumerics.
        o.Run("TOKENEXCHANGE", o.W("token.txt"))
        Dim lines As String() = File.ReadAllLines(o.W("token.txt"))
        Assert.Equal("decodedExchangeToken", lines(0))
        Assert.Matches("^[0-9A-Za-z]{16,}$", lines(1))
        o.Run("TOKENEXCHANGE", o.W("token.xml"))
        ' A second exchange yields a different token.
        Assert.NotEqual(lines(1), XElement.Parse(o.Read("token.xml")).Value.Trim)
        ' "FR" writes the whole service response in place of the reduced output.
        o.Run("TOKENEXCHANGE", o.W("full.xml"), "FR")
        Assert.Equal("TokenExchangeResponse", XElement.Parse(o.Read("full.xml")).Name.LocalName)
    End Sub

    <Fact>
    Public Sub QueryTaxpayerAnswersValidInvalidAndUnknown()
        Dim o As New Olsz(services)
        ' The 11-digit form of the tax number is answered as valid.
        o.Run("QUERYTAXPAYER", "12345678241", o.W("valid.txt"))
        Assert.Equal({"taxpayerValidity;taxNumber", "Érvényes;12345678241"}, File.ReadAllLines(o.W("valid.txt")).Take(2))
        o.Run("QUERYTAXPAYER", "11111111", o.W("invalid.xml"))
        Assert.Equal("Érvénytelen", XElement.Parse(o.Read("invalid.xml")).Element("taxpayerValidity").Value.Trim)
        ' With "FR" the full taxpayer answer is flattened into one row of twelve fields.
        o.Run("QUERYTAXPAYER", "12345678", o.W("full.txt"), "FR")
        Dim rows As String() = File.ReadAllLines(o.W("full.txt"))
        Assert.Equal("true;Teszt Szállító Kft.;Teszt Szállító;12345678;2;41;ORGANIZATION;HQ;HU;1011;Budapest;Fő utca 1.", rows(1))
        ' For an unknown number the full answer has validity false and no taxpayerData element at
        ' all.
        o.Run("QUERYTAXPAYER", "99999999", o.W("unknown.xml"), "FR")
        Dim answer As XElement = XElement.Parse(o.Read("unknown.xml"))
        Assert.Equal("false", answer.Descendants().Single(Function(e) e.Name.LocalName = "taxpayerValidity").Value)
        Assert.DoesNotContain(answer.Descendants(), Function(e) e.Name.LocalName = "taxpayerData")
    End Sub

    <Fact>
    Public Sub AWrongPasswordWritesTheServiceErrors()
        ' The second credential entry is changed, so the service refuses the user.
        Dim o As New Olsz(services, {"tesztelek01", "rossz", "12345678", "x", "ABCDEF1234567890"})
        o.Run("QUERYTAXPAYER", "12345678", o.W("hiba.txt"))
        ' Service errors go out as rows under the funcCode;errorCode;message header.
        Assert.Equal({"funcCode;errorCode;message"}, File.ReadAllLines(o.W("hiba.txt")).Take(1))
        Assert.StartsWith("ERROR;INVALID_SECURITY_USER;", File.ReadAllLines(o.W("hiba.txt"))(1))
        ' In XML the service's error response is written unchanged.
        o.Run("TOKENEXCHANGE", o.W("hiba.xml"))
        Assert.Equal("GeneralErrorResponse", XElement.Parse(o.Read("hiba.xml")).Name.LocalName)
    End Sub

    <Fact>
    Public Sub NoServiceWritesTheExceptionMessageAsOneRow()
        ' With tesztUsed false the call reaches no service here.
        Dim o As New Olsz(services, extra:="<tesztUsed>false</tesztUsed>")
        o.Run("TOKENEXCHANGE", o.W("hiba.txt"))
        Dim rows As String() = File.ReadAllLines(o.W("hiba.txt"))
        ' The exception message becomes one row with funcCode and errorCode left empty.
        Assert.StartsWith(";;", rows(1))
        Assert.True(rows(1).Length > 2)
    End Sub

    <Fact>
    Public Sub SaveRequestWritesTheRequestBesideTheResponse()
        Dim o As New Olsz(services)
        ' With saveRequest on, the sent request is written as request.xml in the response's
        ' directory, with the login.
        o.Config("saveRequest", "True")
        o.Run("TOKENEXCHANGE", o.W("token.txt"))
        Dim request As XElement = XElement.Parse(o.Read("request.xml"))
        Assert.Equal("TokenExchangeRequest", request.Name.LocalName)
        Assert.Equal("tesztelek01", request.Descendants().First(Function(e) e.Name.LocalName = "login").Value)
    End Sub
    <Fact>
    Public Sub ARefusedRequestWritesEachValidationMessage()
        Dim o As New Olsz(services)
        ' A seven-digit tax number is refused, and each validation message gets its own row in the
        ' order the service returns them.
        o.Run("QUERYTAXPAYER", "1234567", o.W("hiba.txt"))
        Dim rows As String() = File.ReadAllLines(o.W("hiba.txt"))
        Assert.StartsWith("ERROR;INVALID_REQUEST;", rows(1))
        Assert.StartsWith("ERROR;SCHEMA_VIOLATION;", rows(2))
    End Sub

    <Fact>
    Public Sub TestModeWithTesztWarningShowsAMessageBeforeSending()
        Dim o As New Olsz(services, extra:="<tesztWarning>true</tesztWarning>")
        ' With tesztWarning on, a window titled OK opens before sending, and the output file does
        ' not exist while it is open.
        Assert.NotNull(o.ShowsWindow("OK", "TOKENEXCHANGE", o.W("token.txt")))
        Assert.False(File.Exists(o.W("token.txt")))
    End Sub
End Class
