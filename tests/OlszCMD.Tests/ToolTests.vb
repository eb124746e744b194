''' <summary>Issue 7: VIEW, SETTINGS, XSD, VALIDATE and MAIL.</summary>
<Collection("program")>
Public Class ToolTests
    Private ReadOnly services As Services

    Public Sub New(ByVal services As Services)
        Me.services = services
    End Sub

    <Fact>
    Public Sub ViewShowsTxtAndIndentedXml()
        Dim o As New Olsz(services)
        File.WriteAllText(o.W("valasz.txt"), "transactionid" & vbNewLine & "24KYOCEJVFDU")
        ' VIEW opens a window titled with the file name. The text file's content must appear in
        ' one of the open windows.
        Assert.NotNull(o.ShowsWindow("valasz.txt", "VIEW", o.W("valasz.txt")))
        Assert.Contains(Olsz.Windows().Values, Function(t) t.Contains("24KYOCEJVFDU"))
        File.WriteAllText(o.W("valasz.xml"), "<a><b>1</b></a>")
        Assert.NotNull(o.ShowsWindow("valasz.xml", "VIEW", o.W("valasz.xml")))
        ' XML is shown indented by two spaces. CRs are removed so the check does not depend on the
        ' line ending used.
        Assert.Contains(Olsz.Windows().Values, Function(t) t.Replace(vbCr, "") = "<a>" & vbLf & "  <b>1</b>" & vbLf & "</a>")
    End Sub

    <Fact>
    Public Sub SettingsSavesTheChangedModeAndStatusAnswersIt()
        Dim o As New Olsz(services)
        Dim dialog As String = o.ShowsWindow("Beállítások", "SETTINGS")
        ' tesztUsed's row, its drop-down, then False in the list (alphabetical grid, 1280x1024 screen)
        Olsz.Click(dialog, 391, 357)
        Olsz.Click(dialog, 582, 357)
        Olsz.Click(dialog, 310, 389)
        ' Saving is done by clicking the window titled OK that the dialog opened.
        Olsz.Click(Olsz.Windows().First(Function(w) w.Value = "OK").Key, 10, 10)
        o.Run("STATUS", o.W("status.txt"))
        ' After saving, STATUS's second line reads ONLINESZAMLA. The rewritten settings file must
        ' still hold the login.
        Assert.Equal("ONLINESZAMLA", File.ReadAllLines(o.W("status.txt"))(1))
        Assert.Contains("<t_login>tesztelek01</t_login>", File.ReadAllText(Path.Combine(o.Dir, "OnlineSzamla.xml")))
    End Sub

    <Fact>
    Public Sub SettingsCancelLeavesTheFile()
        Dim o As New Olsz(services)
        Dim before As String = File.ReadAllText(Path.Combine(o.Dir, "OnlineSzamla.xml"))
        o.ShowsWindow("Beállítások", "SETTINGS")
        ' Cancelling must leave the settings file exactly as it was.
        Olsz.Click(Olsz.Windows().First(Function(w) w.Value = "Mégse").Key, 10, 10)
        Assert.Equal(before, File.ReadAllText(Path.Combine(o.Dir, "OnlineSzamla.xml")))
    End Sub

    <Fact>
    Public Sub XsdOpensTheViewerOnTheShippedSchema()
        ' XSD opens a viewer window whose title names the schema file.
        Assert.NotNull(New Olsz(services).ShowsWindow("XSD megtekintő - InvoiceData.xsd", "XSD"))
    End Sub

    <Fact>
    Public Sub ValidateBothWays()
        ' testToolUsing has to be on for the "3RD" way to run at all (see the next test).
        Dim o As New Olsz(services, extra:="<testToolUsing>true</testToolUsing>")
        o.Invoice("jo.xml", "SZ-1")
        File.WriteAllText(o.W("rossz.xml"), File.ReadAllText(o.W("jo.xml")).Replace("<currencyCode>HUF", "<currencyCode>forint").Replace("<base:taxpayerId>12345678", vbLf & "<base:taxpayerId>1234"))
        ' The default way and "3RD" must give the same output format.
        For Each way As String In {"", "3RD"}
            o.Run("VALIDATE", o.W("jo.xml"), o.W("jo.txt"), way)
            ' A valid invoice leaves the output empty.
            Assert.Equal("", o.Read("jo.txt").Trim)
            o.Run("VALIDATE", o.W("rossz.xml"), o.W("rossz.txt"), way)
            Dim errors As String() = File.ReadAllLines(o.W("rossz.txt")).Where(Function(l) l.Length > 0).ToArray
            Assert.Equal(2, errors.Length)
            ' Errors are listed in document order, so taxpayerId comes before currencyCode.
            Assert.StartsWith("Sor: 5, pozíció: ", errors(0))
            Assert.Contains("taxpayerId", errors(0))
            Assert.Contains("currencyCode", errors(1))
            File.WriteAllText(o.W("tort.xml"), "<InvoiceData>")
            o.Run("VALIDATE", o.W("tort.xml"), o.W("tort.txt"), way)
            ' An unclosed root fails as a parse error. "<InvoiceData>" is 13 characters, so the
            ' reported position is 14, just past it.
            Assert.StartsWith("Sor: 1, pozíció: 14, hiba: ", o.Read("tort.txt"))
        Next
    End Sub

    <Fact>
    Public Sub Validate3rdWithoutTestToolShowsAMessageAndWritesNothing()
        Dim o As New Olsz(services)
        o.Invoice("jo.xml", "SZ-1")
        ' Without testToolUsing, "3RD" shows an OK message and no output file is written.
        Assert.NotNull(o.ShowsWindow("OK", "VALIDATE", o.W("jo.xml"), o.W("jo.txt"), "3RD"))
        Assert.False(File.Exists(o.W("jo.txt")))
    End Sub

    <Fact>
    Public Sub MailSendsSubjectBodyAndAttachments()
        Dim o As New Olsz(services)
        ' The GUID tag picks this run's mails out of the shared mail directory.
        Dim tag As String = Guid.NewGuid.ToString("N")
        File.WriteAllText(o.W("MAIL.TXT"), $"<subject>Szamla {tag}</subject>" & vbNewLine & "Lásd a mellékletet")
        File.WriteAllText(o.W($"a{tag}.txt"), "egy")
        File.WriteAllText(o.W($"b{tag}.xml"), "<ketto/>")
        ' MAIL.TXT gives the subject in a <subject> line and the body after it. The other
        ' arguments are attachments.
        o.Run("MAIL", o.W("MAIL.TXT"), o.W($"a{tag}.txt"), o.W($"b{tag}.xml"))
        ' A MAIL call with only an attachment and no MAIL.TXT still sends a mail, which is picked
        ' up because its attachment name carries the tag.
        o.Run("MAIL", o.W($"b{tag}.xml"))
        ' Sent mails are read as files from the "new" folder of the mail directory.
        Dim mails As String() = Directory.GetFiles(Path.Combine(services.MailDir, "new")).Select(Function(f) File.ReadAllText(f)).Where(Function(m) m.Contains(tag)).ToArray
        Assert.Equal(2, mails.Length)
        Dim full As String = mails.Single(Function(m) m.Contains($"a{tag}.txt"))
        Assert.Contains($"Subject: Szamla {tag}", full)
        ' The body is sent as UTF-8 encoded in Base64.
        Assert.Contains(Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("Lásd a mellékletet")), full)
        ' Each attachment's filename header is followed by a blank line and then its Base64
        ' content.
        Assert.Contains($"filename=a{tag}.txt" & vbLf & vbLf & Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("egy")), full)
        Assert.Contains($"b{tag}.xml", full)
        ' The mail without the text attachment must go to the expected default recipient.
        Assert.Contains("To: konyveles@example.hu", mails.Single(Function(m) Not m.Contains($"a{tag}.txt")))
    End Sub
End Class
