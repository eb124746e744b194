Imports System.Security.Cryptography

''' <summary>Issue 2: the help window, STATUS, VERSION and FILESHA256.</summary>
<Collection("program")>
Public Class FrameTests
    Private ReadOnly services As Services

    ''' <summary>
    ''' xUnit passes in the one Services instance shared by the "program" collection, so every test
    ''' here talks to the same servers.
    ''' </summary>
    Public Sub New(ByVal services As Services)
        Me.services = services
    End Sub

    <Fact>
    Public Sub NoArgumentShowsTheHelpWindow()
        ' ShowsWindow gives a window id only if a window with exactly this title appears while it
        ' polls, so NotNull proves that a run without arguments opened it.
        Assert.NotNull(New Olsz(services).ShowsWindow("Hiányzó paraméterek"))
        ' Windows also lists controls by their text, so the usage line is matched inside the help
        ' window and not in its title.
        Assert.Contains(Olsz.Windows().Values, Function(t) t.Contains("OlszCommandline  TOKENEXCHANGE  C:\TMP\VALASZ.TXT"))
    End Sub

    <Fact>
    Public Sub StatusWritesTheModeOfTheSettingsFile()
        Dim teszt As New Olsz(services)
        ' The default settings file carries tesztUsed true, so this run reports the test mode.
        teszt.Run("STATUS", teszt.W("status.txt"))
        Assert.Equal({"status", "ONLINESZAMLA-TEST"}, File.ReadAllLines(teszt.W("status.txt")))
        ' Because extra holds its own tesztUsed element, the constructor leaves out its default
        ' one, and only false is in the file.
        Dim eles As New Olsz(services, extra:="<tesztUsed>false</tesztUsed>")
        eles.Run("STATUS", eles.W("status.txt"))
        Assert.Equal({"status", "ONLINESZAMLA"}, File.ReadAllLines(eles.W("status.txt")))
    End Sub

    <Fact>
    Public Sub SingletonTakesTheModeFromTheProgramConfig()
        Dim o As New Olsz(services)
        ' The settings file still says tesztUsed true, so reading ONLINESZAMLA shows that with
        ' singleton set the mode is taken from the program's own config.
        o.Config("singleton", "True")
        o.Run("STATUS", o.W("status.txt"))
        Assert.Equal("ONLINESZAMLA", File.ReadAllLines(o.W("status.txt"))(1))
    End Sub

    <Fact>
    Public Sub VersionWritesVersionCreatorDateAndHistory()
        Dim o As New Olsz(services)
        o.Run("VERSION", o.W("version.txt"))
        Dim lines As String() = File.ReadAllLines(o.W("version.txt"))
        Assert.Equal({"Modul információ", "Verzió:3.21", "VALVATRA", "2021.03.20"}, lines.Take(4))
        ' Everything after the four header lines is compared as one block, joined with vbNewLine
        ' and trimmed at both ends.
        Assert.Equal(OnlineSzamla.Utils.History.Trim, String.Join(vbNewLine, lines.Skip(4)).Trim)
    End Sub

    <Fact>
    Public Sub FileSha256WritesTheHashOfTheFile()
        Dim o As New Olsz(services)
        File.WriteAllText(o.W("szamla.pdf"), "%PDF-1.4 számla")
        o.Run("FILESHA256", o.W("szamla.pdf"), o.W("hash.txt"))
        Using h As SHA256 = SHA256.Create()
            ' The expected value is computed here over the same bytes, as upper-case hex without
            ' dashes ("AB-12" becomes "AB12"), and the program's output is trimmed before
            ' comparing.
            Assert.Equal(BitConverter.ToString(h.ComputeHash(File.ReadAllBytes(o.W("szamla.pdf")))).Replace("-", ""), o.Read("hash.txt").Trim)
        End Using
    End Sub
    <Fact>
    Public Sub AnUnknownFunctionShowsAMessageAndWritesNothing()
        Dim o As New Olsz(services)
        ' The run must show a window titled "OK", and the empty work folder then proves that no
        ' answer file was written for the unknown function.
        Assert.NotNull(o.ShowsWindow("OK", "NINCSILYEN", o.W("valasz.txt")))
        Assert.Empty(Directory.GetFiles(o.Work))
    End Sub
End Class
