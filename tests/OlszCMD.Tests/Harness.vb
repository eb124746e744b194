Imports System.Diagnostics
Imports System.Net.Sockets
Imports System.Text.RegularExpressions

''' <summary>
''' Starts the service's stand-in (stubs/NavServer) and an SMTP server (aiosmtpd) once for all tests.
''' </summary>
Public Class Services
    Implements IDisposable
    ''' <summary>
    ''' Shared, so the walk up the folders happens once per test process.
    ''' </summary>
    Public Shared ReadOnly Root As String = FindRoot()
    ''' <summary>
    ''' The two ports are picked by the OS in FreePort and are handed to the servers and, through
    ''' OnlineSzamla.xml, to the program.
    ''' </summary>
    Public ReadOnly NavPort As Integer = FreePort()
    Public ReadOnly SmtpPort As Integer = FreePort()
    ''' <summary>
    ''' The aiosmtpd Mailbox handler stores each received message in this folder, which is unique to
    ''' each Services instance.
    ''' </summary>
    Public ReadOnly MailDir As String = Path.Combine(Path.GetTempPath(), "olsz-mail-" & Guid.NewGuid.ToString("N"))
    ''' <summary>
    ''' Only the two server processes; program runs are kept in Olsz.Started.
    ''' </summary>
    Private ReadOnly servers As New List(Of Process)

    Public Sub New()
        ' NavServer is given its port and the stubs folder as arguments.
        servers.Add(Process.Start(New ProcessStartInfo("dotnet", $"""{Root}/stubs/NavServer/bin/Debug/net10.0/NavServer.dll"" {NavPort} ""{Root}/stubs""") With {.UseShellExecute = False}))
        ' -n skips setuid, -l sets the loopback listen address, and -c picks the handler class,
        ' whose argument is MailDir.
        servers.Add(Process.Start(New ProcessStartInfo("/usr/bin/python3", $"-m aiosmtpd -n -l 127.0.0.1:{SmtpPort} -c aiosmtpd.handlers.Mailbox ""{MailDir}""") With {.UseShellExecute = False}))
        ' Waits until each port accepts a TCP connection, so no test starts before both servers
        ' listen.
        For Each port As Integer In {NavPort, SmtpPort}
            Dim deadline As DateTime = DateTime.Now.AddSeconds(60)
            Do
                Try
                    Using c As New TcpClient("127.0.0.1", port)
                    End Using
                    Exit Do
                Catch ex As SocketException When DateTime.Now < deadline
                    Threading.Thread.Sleep(200)
                End Try
            Loop
        Next
    End Sub

    ''' <summary>
    ''' Climbs parent folders until one holds OlszCommandline.slnx. BaseDirectory ends with "/", so
    ''' the trim is needed first: ".../Debug/net10.0/" becomes ".../Debug/net10.0", and
    ''' GetDirectoryName then gives ".../Debug".
    ''' </summary>
    Private Shared Function FindRoot() As String
        Dim d As String = AppDomain.CurrentDomain.BaseDirectory
        While Not File.Exists(Path.Combine(d, "OlszCommandline.slnx"))
            d = Path.GetDirectoryName(d.TrimEnd("/"c))
        End While
        Return d
    End Function

    ''' <summary>
    ''' Binding to port 0 makes the OS pick an unused port, and the listener is stopped again so
    ''' that a server can bind it. The value is returned by assigning to the function name.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim l As New TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        FreePort = CType(l.LocalEndpoint, Net.IPEndPoint).Port
        l.Stop()
    End Function

    ''' <summary>
    ''' Program runs still open are ended before the servers are killed.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Olsz.EndRuns()
        For Each p As Process In servers
            If Not p.HasExited Then p.Kill()
        Next
    End Sub
End Class

''' <summary>
''' Every class marked Collection("program") shares one Services instance, which xUnit disposes
''' after the last of those tests.
''' </summary>
<CollectionDefinition("program")>
Public Class ProgramCollection
    Implements ICollectionFixture(Of Services)
End Class

''' <summary>
''' A copy of the built program in a folder of its own, with its own OnlineSzamla.xml, run as a
''' calling program runs it: mono OlszCommandline.exe FUNCTION ..., MONO_IOMAP=all.
''' </summary>
Public Class Olsz
    ''' <summary>
    ''' The tax number matches the supplier taxpayerId that Invoice writes.
    ''' </summary>
    Public Shared ReadOnly Supplier As String() = {"tesztelek01", "Jelszo-2021", "12345678", "aa-bbbb-cccc-dd12345678ABCDEFGH", "ABCDEF1234567890"}
    ''' <summary>
    ''' The tax number matches the customer taxpayerId that Invoice writes.
    ''' </summary>
    Public Shared ReadOnly Customer As String() = {"tesztvevo02", "Vevo-Jelszo", "87654321", "ee-ffff-gggg-hh87654321IJKLMNOP", "1234567890ABCDEF"}
    ''' <summary>
    ''' A fresh folder for each instance, so runs never share settings or output files.
    ''' </summary>
    Public ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "olsz-" & Guid.NewGuid.ToString("N"))
    Public ReadOnly Work As String = Path.Combine(Dir, "work")
    ''' <summary>Every program run started; the ones still open are ended after the tests.</summary>
    Public Shared ReadOnly Started As New List(Of Process)

    ''' <summary>user: login, password, tax number, sign key, exchange key; extra: more settings elements</summary>
    Public Sub New(ByVal services As Services, Optional ByVal user As String() = Nothing, Optional ByVal extra As String = "")
        user = If(user, Supplier)
        ' Creating Work also creates Dir, so the files can be copied into it.
        Directory.CreateDirectory(Work)
        ' Copies the built net48 output, so each instance runs its own copy of the program next to
        ' its own settings file.
        For Each f As String In Directory.GetFiles(Path.Combine(Services.Root, "src/bin/Debug/net48"))
            File.Copy(f, Path.Combine(Dir, Path.GetFileName(f)))
        Next
        ' tesztUsed true is added only when extra has no tesztUsed of its own, so a test can set
        ' the mode without a duplicate element. t_url points at the NavServer port, url at port 1
        ' on loopback, and the SMTP settings at the aiosmtpd port.
        File.WriteAllText(Path.Combine(Dir, "OnlineSzamla.xml"), $"<AppSettings><t_login>{user(0)}</t_login><t_password>{user(1)}</t_password>" &
            $"<t_taxNumber>{user(2)}</t_taxNumber><t_signKey>{user(3)}</t_signKey><t_decKey>{user(4)}</t_decKey>{If(extra.Contains("<tesztUsed>"), "", "<tesztUsed>true</tesztUsed>")}" &
            $"<t_url>http://127.0.0.1:{services.NavPort}/invoiceService/v3</t_url><url>http://127.0.0.1:1/invoiceService/v3</url>" &
            $"<smtpServer>127.0.0.1</smtpServer><smtpPort>{services.SmtpPort}</smtpPort><mailFrom>olsz@example.hu</mailFrom><mailTo>konyveles@example.hu</mailTo>{extra}</AppSettings>")
    End Sub

    ''' <summary>Sets one application setting of OlszCommandline.exe.config.</summary>
    Public Sub Config(ByVal name As String, ByVal value As String)
        Dim p As String = Path.Combine(Dir, "OlszCommandline.exe.config")
        ' The pattern matches either an empty <value /> or a filled <value>...</value> after the
        ' named setting's tag. Only one group takes part in a match, so "$1$2" restores that
        ' opening tag: <setting name="singleton" ...><value>False</value> becomes
        ' ...<value>True</value>. The name goes into the pattern unescaped.
        File.WriteAllText(p, Regex.Replace(File.ReadAllText(p), $"(<setting name=""{name}""[^>]*>\s*)<value\s*/>|(<setting name=""{name}""[^>]*>\s*)<value>[^<]*</value>", $"$1$2<value>{value}</value>"))
    End Sub

    Public Function Start(ParamArray args As String()) As Process
        ' Empty arguments are dropped and each remaining one is quoted, so ("STATUS", "", "a b")
        ' becomes OlszCommandline.exe "STATUS" "a b".
        Dim psi As New ProcessStartInfo("mono", "OlszCommandline.exe " & String.Join(" ", args.Where(Function(a) a <> "").Select(Function(a) """" & a & """"))) With {
            .UseShellExecute = False, .WorkingDirectory = Dir}
        ' MONO_IOMAP=all makes Mono map Windows-style paths, such as backslashes and differing
        ' case, onto the file system.
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Dim p As Process = Process.Start(psi)
        SyncLock Started
            Started.Add(p)
        End SyncLock
        Return p
    End Function

    ''' <summary>Runs the program; a run that does not end (a message box) fails the test.</summary>
    Public Sub Run(ParamArray args As String())
        Dim p As Process = Start(args)
        ' A run still going after 60 seconds is killed before the failure, so it does not outlive
        ' the test.
        If Not p.WaitForExit(60000) Then
            p.Kill()
            Assert.Fail("The program did not end (a message box?): " & String.Join(" ", args))
        End If
    End Sub

    ''' <summary>Starts the program and waits for a window with this title: its id, or Nothing.</summary>
    Public Function ShowsWindow(ByVal title As String, ParamArray args As String()) As String
        ' Now and then a start under Xvfb shows no window in time (seen in CI): such a run gets one more try
        For attempt As Integer = 1 To 2
            ' Runs of every instance are ended first, so a window left from an earlier run cannot
            ' match the title.
            EndRuns()
            Start(args)
            ' Up to 50 polls 300 ms apart, about 15 seconds plus xdotool time, for each attempt.
            For i As Integer = 1 To 50
                Dim w = Windows().FirstOrDefault(Function(x) x.Value = title)
                ' FirstOrDefault on a dictionary yields a default pair whose Key is Nothing when
                ' no window matches.
                If w.Key IsNot Nothing Then Return w.Key
                Threading.Thread.Sleep(300)
            Next
        Next
        Return Nothing
    End Function

    ''' <summary>Ends the runs still open (windows).</summary>
    Public Shared Sub EndRuns()
        SyncLock Started
            ' The killed runs are also waited for, so their windows are gone before the next
            ' start.
            For Each p As Process In Started.Where(Function(x) Not x.HasExited)
                p.Kill()
                p.WaitForExit()
            Next
        End SyncLock
    End Sub

    ''' <summary>Every window's id and name; a control's name is its text. (xdotool's --name does not match non-ASCII.)</summary>
    Public Shared Function Windows() As Dictionary(Of String, String)
        ' Search output is one id per line. Each name is then fetched on its own and its trailing
        ' newline trimmed. No output gives an empty dictionary.
        Return Xdotool("search --name .").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).ToDictionary(Function(id) id, Function(id) Xdotool("getwindowname " & id).TrimEnd)
    End Function

    Public Shared Function Xdotool(ByVal args As String) As String
        ' Standard output is read to its end before WaitForExit, so a full pipe cannot hold the
        ' process.
        Using p As Process = Process.Start(New ProcessStartInfo("xdotool", args) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Xdotool = p.StandardOutput.ReadToEnd
            p.WaitForExit()
        End Using
    End Function

    ''' <summary>Clicks at x, y inside a window.</summary>
    Public Shared Sub Click(ByVal id As String, ByVal x As Integer, ByVal y As Integer)
        Xdotool($"mousemove --window {id} {x} {y} click 1")
        ' The pause gives the program time to react to the click.
        Threading.Thread.Sleep(500)
    End Sub

    Public Function W(ByVal name As String) As String
        Return Path.Combine(Work, name)
    End Function

    Public Function Read(ByVal name As String) As String
        Return File.ReadAllText(W(name))
    End Function

    ''' <summary>Writes an invoice document into the work folder and gives its path.</summary>
    Public Function Invoice(ByVal name As String, ByVal number As String, Optional ByVal issueDate As String = "2021-03-01", Optional ByVal original As String = Nothing) As String
        ' The invoiceReference is written only when original is given, and it always carries
        ' modificationIndex 1.
        Dim reference As String = If(original Is Nothing, "", $"<invoiceReference><originalInvoiceNumber>{original}</originalInvoiceNumber><modifyWithoutMaster>false</modifyWithoutMaster><modificationIndex>1</modificationIndex></invoiceReference>")
        Dim p As String = W(name)
        Directory.CreateDirectory(Path.GetDirectoryName(p))
        ' issueDate is also used as the delivery and payment date, and the amounts are fixed at
        ' 1000 net and 270 VAT.
        File.WriteAllText(p, $"<?xml version=""1.0"" encoding=""UTF-8""?>
<InvoiceData xmlns=""http://schemas.nav.gov.hu/OSA/3.0/data"" xmlns:base=""http://schemas.nav.gov.hu/OSA/3.0/base"">
<invoiceNumber>{number}</invoiceNumber><invoiceIssueDate>{issueDate}</invoiceIssueDate><completenessIndicator>false</completenessIndicator>
<invoiceMain><invoice>{reference}<invoiceHead><supplierInfo><supplierTaxNumber><base:taxpayerId>12345678</base:taxpayerId><base:vatCode>2</base:vatCode><base:countyCode>41</base:countyCode></supplierTaxNumber>
<supplierName>Teszt Szállító Kft.</supplierName><supplierAddress><base:countryCode>HU</base:countryCode><base:postalCode>1011</base:postalCode><base:city>Budapest</base:city><base:additionalAddressDetail>Fő utca 1.</base:additionalAddressDetail></supplierAddress></supplierInfo>
<customerInfo><customerVatStatus>DOMESTIC</customerVatStatus><customerVatData><customerTaxNumber><base:taxpayerId>87654321</base:taxpayerId><base:vatCode>2</base:vatCode><base:countyCode>13</base:countyCode></customerTaxNumber></customerVatData><customerName>Teszt Vevő Bt.</customerName></customerInfo>
<invoiceDetail><invoiceCategory>NORMAL</invoiceCategory><invoiceDeliveryDate>{issueDate}</invoiceDeliveryDate><currencyCode>HUF</currencyCode><exchangeRate>1</exchangeRate><paymentMethod>TRANSFER</paymentMethod><paymentDate>{issueDate}</paymentDate><invoiceAppearance>ELECTRONIC</invoiceAppearance></invoiceDetail></invoiceHead>
<invoiceSummary><summaryNormal><invoiceNetAmount>1000</invoiceNetAmount><invoiceNetAmountHUF>1000</invoiceNetAmountHUF><invoiceVatAmount>270</invoiceVatAmount><invoiceVatAmountHUF>270</invoiceVatAmountHUF></summaryNormal></invoiceSummary></invoice></invoiceMain></InvoiceData>")
        Return p
    End Function

    ''' <summary>Sends a document with MANAGEINVOICE and gives the transaction id.</summary>
    Public Function Send(ByVal xmlPath As String, ParamArray options As String()) As String
        ' The unique file name keeps repeated sends in one instance from overwriting each other's
        ' answers.
        Dim r As String = W("send-" & Guid.NewGuid.ToString("N") & ".txt")
        Run({"MANAGEINVOICE", xmlPath, r}.Concat(options).ToArray)
        Dim lines As String() = File.ReadAllLines(r)
        ' The first line may start with a byte order mark, which is trimmed before the header
        ' check. The id is on the second line.
        Assert.Equal("transactionid", lines(0).Trim(ChrW(&HFEFF)))
        Return lines(1).Trim
    End Function
End Class
