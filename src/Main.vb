' Command-line front end that turns a function keyword and its positional arguments into one call
' against the OnlineSzamla library, then writes the outcome to a TXT or XML response file. Main
' loads the settings, copies the active credentials into shared Utils fields, and passes the raw
' argument array to Menu. Menu checks the paths and options for each keyword and calls one private
' handler. Most handlers follow the same path: build a request object, call GenXML, Send the
' resulting string, then write either the formatted result or, when the response is empty, an
' error file through WriteErrorResponse. Invoice submission and technical annulment first run a
' token exchange and pass its decoded token into the second request. Any exception that escapes
' Menu is caught in Main and shown in a message box.
Imports System.Configuration
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Windows.Forms
Imports OnlineSzamla

''' <summary>
''' Olsz konzolos verzió
''' </summary>
''' <remarks>Online Számla v.3.0 XML struktúrával és API v3 kliens üzenet küldésével</remarks>
Public NotInheritable Class Main
    ''' <summary>
    ''' WriteHistory prints version, creator and created as three consecutive lines, both in the
    ''' response file and in the viewer dialog.
    ''' </summary>
    Private Shared version As String = "Verzió:3.21"
    Private Shared creator As String = "VALVATRA"
    Private Shared created As String = "2021.03.20"

    ''' <summary>
    ''' A kérés XML mentése a válasz könyvtárába
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared saveRequest As Boolean = False

    ''' <summary>
    ''' Windows Forms dialogs such as frmFileViewer and MessageBox need a single-threaded apartment,
    ''' so the entry point must keep this attribute.
    ''' </summary>
    <STAThread()>
    Public Shared Sub Main()


        ' Visual styles must be enabled before the first form or message box is created, so this
        ' stays the first statement.
        Application.EnableVisualStyles()

        ' GetCommandLineArgs puts the executable path in element 0, so params(1) is the function
        ' keyword and params(2) onward are its arguments; Length < 2 therefore means no keyword
        ' was given.
        Dim params() As String = Environment.GetCommandLineArgs()
        Dim writer As New StringBuilder

        ' With no keyword, the usage text is built as an RTF document and shown in a modal viewer
        ' instead of running any function.
        If params.Length < 2 Then
            'Ha nincs megadva egy sem
            writer.AppendLine("{\rtf1\ansi\deff0{\fonttbl{\f0\fnil\fcharset0 Microsoft Sans Serif;}{\f1\fnil Microsoft Sans Serif;}}\viewkind4\uc1\pard\lang2052\f0\fs20")
            ' In the colour table the leading semicolon is entry 0 (auto), so \cf1 is black
            ' (0,0,0), \cf2 is blue (0,0,255) and \cf3 is red (255,0,0); the \cf switches below
            ' pick colours by these indexes.
            writer.AppendLine("{\colortbl;\red0\green0\blue0;\red0\green0\blue255;\red255\green0\blue0;}")
            ' \cf2 makes the heading blue and \b ... \b0 bolds only the heading text.
            writer.AppendLine("\cf2\b A konzolos modul használata: \b0\par")
            ' \cf3 turns the following note about square brackets red.
            writer.AppendLine("\cf3\par")
            writer.AppendLine("A szögletes zárójel [opcionális] paramétert jelöl\par")
            ' \cf1 switches back to black for the rest of the help text.
            writer.AppendLine("\cf1\par")
            writer.AppendLine("\b Technikai érvénytelenítés beküldése:\b0\par")
            ' Backslash is the RTF control character, so each path separator is written twice to
            ' show as a single backslash; VB string literals do no escaping of their own.
            writer.AppendLine("OlszCommandline  MANAGEANNULMENT  C:\\TMP\\[ANNUL.XML]  C:\\TMP\\VALASZ.TXT\par")
            writer.AppendLine("OlszCommandline  MANAGEANNULMENT  C:\\TMP\\[ANNUL.XML]  C:\\TMP\\VALASZ.XML [FR]\par")
            writer.AppendLine("\par")
            writer.AppendLine("\b Számlaadat-szolgáltatás beküldése:\b0\par")
            writer.AppendLine("OlszCommandline  MANAGEINVOICE  C:\\TMP\\[SZAMLA.XML]  C:\\TMP\\VALASZ.TXT [GZIP]\par")
            writer.AppendLine("OlszCommandline  MANAGEINVOICE  C:\\TMP\\[SZAMLA.XML]  C:\\TMP\\VALASZ.XML  [FR] [GZIP]\par")
            writer.AppendLine("OlszCommandline  MANAGEINVOICE  C:\\TMP\\SZAMLA.XML  C:\\TMP\\VALASZ.XML  [FR] [GZIP] [E-HASH:] [CI] \par")
            writer.AppendLine("\par")
            writer.AppendLine("\b Számlalánc kivonatos lekérdezése:\b0\par")
            writer.AppendLine("OlszCommandline  QUERYINVOICECHAINDIGEST  1  00001/2020  OUT  C:\\TMP\\VALASZ.XML \par")
            writer.AppendLine("OlszCommandline  QUERYINVOICECHAINDIGEST  1  00001/2020  IN:28040507  C:\\TMP\\VALASZ.XML \par")
            writer.AppendLine("OlszCommandline  QUERYINVOICECHAINDIGEST  1  00001/2020  OUT  C:\\TMP\\VALASZ.TXT \par")
            writer.AppendLine("OlszCommandline  QUERYINVOICECHAINDIGEST  1  00001/2020  IN:28040507  C:\\TMP\\VALASZ.TXT \par")
            writer.AppendLine("\par")
            writer.AppendLine("\b Sikeres adatszolgáltatás ellenőrzése:\b0\par")
            writer.AppendLine("OlszCommandline  QUERYINVOICECHECK  1  00001/2020  OUT  C:\\TMP\\VALASZ.TXT \par")
            writer.AppendLine("OlszCommandline  QUERYINVOICECHECK  1  00001/2020  IN:28040507  C:\\TMP\\VALASZ.TXT \par")
            writer.AppendLine("OlszCommandline  QUERYINVOICECHECK  1  00001/2020  OUT  C:\\TMP\\VALASZ.XML \par")
            writer.AppendLine("OlszCommandline  QUERYINVOICECHECK  1  00001/2020  IN:28040507  C:\\TMP\\VALASZ.XML \par")
            writer.AppendLine("\par")
            writer.AppendLine("\b Számlaadatok teljes adattartalmú lekérdezése:\b0\par")
            writer.AppendLine("OlszCommandline  QUERYINVOICEDATA  1  00001/2020  OUT C:\\TMP\\VALASZ.TXT [GIX]\par")
            writer.AppendLine("OlszCommandline  QUERYINVOICEDATA  1  00001/2020  IN:28040507 C:\\TMP\\VALASZ.TXT [GIX]\par")
            writer.AppendLine("OlszCommandline  QUERYINVOICEDATA  1  00001/2020  OUT C:\\TMP\\VALASZ.XML [GIX] \par")
            writer.AppendLine("OlszCommandline  QUERYINVOICEDATA  1  00001/2020  IN:28040507 C:\\TMP\\VALASZ.XML [GIX] \par")
            writer.AppendLine("\par")
            writer.AppendLine("\b Számlaadatok kivonatos lekérdezése:\b0\par")
            writer.AppendLine("OlszCommandline  QUERYINVOICEDIGEST  1  OUT C:\\TMP\\PARAMS.TXT  C:\\TMP\\VALASZ.TXT \par")
            writer.AppendLine("OlszCommandline  QUERYINVOICEDIGEST  1  IN C:\\TMP\\PARAMS.TXT  C:\\TMP\\VALASZ.TXT \par")
            writer.AppendLine("OlszCommandline  QUERYINVOICEDIGEST  1  OUT C:\\TMP\\PARAMS.TXT  C:\\TMP\\VALASZ.XML \par")
            writer.AppendLine("OlszCommandline  QUERYINVOICEDIGEST  1  IN C:\\TMP\\PARAMS.TXT  C:\\TMP\\VALASZ.XML \par")
            writer.AppendLine("\par")
            writer.AppendLine("\b  Beküldött tranzakciók lekérdezése megadott időintervallum alapján:\b0\par")
            writer.AppendLine("OlszCommandline  QUERYTRANSACTIONLIST  1  2020-02-01T06:46:42.000Z/2020-02-01T12:46:42.000Z  C:\\TMP\\VALASZ.TXT \par")
            writer.AppendLine("OlszCommandline  QUERYTRANSACTIONLIST  1  2020-02-01T06:46:42.000Z/2020-02-01T12:46:42.000Z  C:\\TMP\\VALASZ.XML \par")
            writer.AppendLine("\par")
            writer.AppendLine("\b Feldolgozási eredményének lekérdezése:\b0\par")
            writer.AppendLine("OlszCommandline  QUERYTRANSACTIONSTATUS  24KYOCEJVFDU  C:\\TMP\\VALASZ.TXT  [OR]\par")
            writer.AppendLine("OlszCommandline  QUERYTRANSACTIONSTATUS  24KYOCEJVFDU  C:\\TMP\\VALASZ.XML  [FR]  [OR]\par")
            writer.AppendLine("\par")
            writer.AppendLine("\b Belföldi adószám ellenőrzése:\b0\par")
            writer.AppendLine("OlszCommandline  QUERYTAXPAYER  380440507  C:\\TMP\\VALASZ.TXT [FR]\par")
            writer.AppendLine("OlszCommandline  QUERYTAXPAYER  380440507  C:\\TMP\\VALASZ.XML [FR]\par")
            writer.AppendLine("\par")
            writer.AppendLine("\b Tokenkérés:\b0\par")
            writer.AppendLine("OlszCommandline  TOKENEXCHANGE  C:\\TMP\\VALASZ.TXT\par")
            writer.AppendLine("OlszCommandline  TOKENEXCHANGE  C:\\TMP\\VALASZ.XML [FR]\par")
            writer.AppendLine("\par")
            writer.AppendLine("\b Fájl SHA256 checksum:\b0\par")
            writer.AppendLine("OlszCommandline  FILESHA256  C:\\TMP\\SZAMLA.PDF C:\\TMP\\VALASZ.TXT\par")
            writer.AppendLine("\par")
            writer.AppendLine("\b Fájl megtekintő:\b0\par")
            writer.AppendLine("OlszCommandline  VIEW  C:\\TMP\\VALASZ.TXT\par")
            writer.AppendLine("OlszCommandline  VIEW  C:\\TMP\\VALASZ.XML\par")
            writer.AppendLine("\par")
            writer.AppendLine("\b Levélküldés:\b0\par")
            writer.AppendLine("OlszCommandline  MAIL  [C:\\TMP\\MAIL.TXT] [C:\\TMP\\RESPONSE:_1.XML]...[C:\\TMP\\RESPONSE_3.TXT]\par")
            writer.AppendLine("\par")
            writer.AppendLine("\b XML validálás:\b0\par")
            writer.AppendLine("OlszCommandline  VALIDATE  C:\\TMP\\SZAMLA.XML  C:\\TMP\\VALASZ.TXT  [3RD]\par")
            writer.AppendLine("\par")
            writer.AppendLine("\b XSD megtekintő/szótárazó:\b0\par")
            writer.AppendLine("OlszCommandline  XSD\par")
            writer.AppendLine("\par")
            writer.AppendLine("\b Beállítások:\b0\par")
            writer.AppendLine("OlszCommandline  SETTINGS\par")
            writer.AppendLine("\par")
            writer.AppendLine("\b Modul teszt/éles státusz lekérdezése:\b0\par")
            writer.AppendLine("OlszCommandline  STATUS  [C:\\TMP\\VALASZ.TXT]\par")
            writer.AppendLine("\par")
            writer.AppendLine("\b Modul verzió lekérdezése:\b0\par")
            writer.AppendLine("OlszCommandline  VERSION  [C:\\TMP\\VALASZ.TXT]\par")
            ' This brace closes the group opened by {\rtf1 in the first line, ending the RTF
            ' document assigned to the RichTextBox.
            writer.AppendLine("}")
            ' ShowDialog blocks until the user closes the viewer, and nothing follows the If
            ' block, so the program ends after the help is dismissed.
            Dim frm As New OnlineSzamla.frmFileViewer
            frm.RichTextBox1.Rtf = writer.ToString
            frm.Text = "Hiányzó paraméterek"
            frm.ShowDialog()
        Else
            Try
                ' A fresh AppSettings instance is assigned first so that Load can be called on it;
                ' Load's return value then replaces that instance.
                My.Settings.OnlineSzamlaSettings = New OnlineSzamla.AppSettings
                My.Settings.OnlineSzamlaSettings = My.Settings.OnlineSzamlaSettings.Load
                ' Runs after the settings object is loaded and before the credential fields are
                ' assigned below.
                Utils.Initparams()
                Dim singleton As Boolean = False
                Try
                    ' If the singleton setting is not defined, the swallowed
                    ' SettingsPropertyNotFoundException leaves the flag False and the
                    ' per-environment settings are used.
                    singleton = My.Settings.Item("singleton")
                Catch ex As SettingsPropertyNotFoundException

                End Try

                Try
                    ' saveRequest is read the same way and stays False when missing; when True,
                    ' ManageAnnulment, ManageInvoice, QueryTransactionStatus and TokenExchange
                    ' write the generated request XML next to the response file.
                    saveRequest = My.Settings.Item("saveRequest")
                Catch ex As SettingsPropertyNotFoundException

                End Try

                ' In singleton mode credentials come from flat My.Settings entries; these reads
                ' are outside the inner Try blocks, so a missing entry throws to the outer Catch,
                ' which shows the message and Menu never runs.
                If singleton Then
                    'Passziv beallitasok
                    Utils.login = My.Settings.Item("login")
                    Utils.taxNumber = My.Settings.Item("taxNumber")
                    Utils.password = My.Settings.Item("password")
                    Utils.signKey = My.Settings.Item("signKey")
                    Utils.decKey = My.Settings.Item("decKey")
                    Utils.tesztUsed = My.Settings.Item("tesztUsed")
                Else
                    'Aktiv beallitas
                    Utils.tesztUsed = My.Settings.OnlineSzamlaSettings.tesztUsed
                    Utils.tesztWarning = My.Settings.OnlineSzamlaSettings.tesztWarning
                    ' True selects the t_ prefixed test credentials, False the production ones;
                    ' all five fields always come from the same set.
                    If My.Settings.OnlineSzamlaSettings.tesztUsed Then
                        Utils.login = My.Settings.OnlineSzamlaSettings.t_login
                        Utils.taxNumber = My.Settings.OnlineSzamlaSettings.t_taxNumber
                        Utils.password = My.Settings.OnlineSzamlaSettings.t_password
                        Utils.signKey = My.Settings.OnlineSzamlaSettings.t_signKey
                        Utils.decKey = My.Settings.OnlineSzamlaSettings.t_decKey
                    Else
                        Utils.login = My.Settings.OnlineSzamlaSettings.login
                        Utils.taxNumber = My.Settings.OnlineSzamlaSettings.taxNumber
                        Utils.password = My.Settings.OnlineSzamlaSettings.password
                        Utils.signKey = My.Settings.OnlineSzamlaSettings.signKey
                        Utils.decKey = My.Settings.OnlineSzamlaSettings.decKey
                    End If
                End If
                ' Menu runs inside the Try, so conversion errors such as a non-numeric page in
                ' CInt or CType, and any exception thrown by a handler, end up in the message box
                ' below rather than ending the process.
                Menu(params)
            Catch ex As Exception
                ' Only the exception message is shown; no response file is written for these
                ' failures.
                MessageBox.Show(ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Parancssori funkció végrehajtása
    ''' </summary>
    ''' <param name="params"></param>
    ''' <remarks></remarks>
    Private Shared Sub Menu(ByVal params() As String)
        ' The keyword is compared upper-cased, so "view" and "VIEW" are equal. A failed check in
        ' any branch shows a message and returns without writing a response file.
        Select Case params(1).ToUpper
            Case "TOKENEXCHANGE"
                If params.Length < 3 Then
                    MessageBox.Show("Hiányzó válaszútvonal")
                    Exit Sub
                Else
                    ' Path.GetDirectoryName returns an empty string for a bare name such as
                    ' "VALASZ.TXT", and Directory.Exists("") is False, so every response path must
                    ' include an existing directory.
                    If Not Directory.Exists(Path.GetDirectoryName(params(2))) Then
                        MessageBox.Show("Érvénytelen könyvtárnév")
                        Exit Sub
                    Else
                        ' A path ending in a separator, for example "C:\TMP\", has an empty file
                        ' name and is rejected here because the response needs a file to write.
                        If String.IsNullOrEmpty(Path.GetFileName(params(2))) Then
                            MessageBox.Show("A válasz fájl nevét kötelező megadni")
                            Exit Sub
                        Else
                            ' The extension is upper-cased before comparing, so ".txt" and ".Xml"
                            ' are accepted as well.
                            Dim ext As String = Path.GetExtension(params(2)).ToUpper

                            If ext <> ".XML" And ext <> ".TXT" Then
                                MessageBox.Show("A válasz fájl kiterjesztése TXT vagy XML lehet")
                                Exit Sub
                            Else
                                ' A fourth argument is accepted only if it is FR in any case;
                                ' TokenExchange upper-cases it again before use.
                                If params.Length < 4 Then
                                    TokenExchange(params(2), "")
                                Else
                                    If params(3).ToUpper = "FR" Then
                                        TokenExchange(params(2), params(3))
                                    Else
                                        MessageBox.Show("A kiegészítő paraméter csak FR - Full response értéket vehet fel")
                                        Exit Sub
                                    End If

                                End If
                            End If
                        End If
                    End If
                End If

            ' Expected form: MANAGEANNULMENT, input XML file or directory, response file, optional
            ' FR.
            Case "MANAGEANNULMENT"
                If params.Length < 3 Then
                    MessageBox.Show("Hiányzó XML elérési útvonal")
                    Exit Sub
                Else
                    If params.Length < 4 Then
                        MessageBox.Show("Hiányzó válasz útvonal")
                        Exit Sub
                    Else
                        If Not Directory.Exists(Path.GetDirectoryName(params(2))) Then
                            MessageBox.Show("Érvénytelen XML könyvtárnév")
                            Exit Sub
                        Else
                            ' An empty file name, as in "C:\TMP\", means directory mode: the
                            ' extension and existence checks are skipped and ManageAnnulment later
                            ' loads the XML files from that directory.
                            If Not String.IsNullOrEmpty(Path.GetFileName(params(2))) Then
                                If Path.GetExtension(params(2)).ToUpper <> ".XML" Then
                                    MessageBox.Show("Az elküldendő fájl kiterjesztése csak XML lehet")
                                    Exit Sub
                                ElseIf Not File.Exists(params(2)) Then
                                    MessageBox.Show("Hiányzó XML fájl")
                                    Exit Sub
                                End If
                            End If

                            ' The response path goes through the same directory, file name and
                            ' extension checks as in TOKENEXCHANGE.
                            If Not Directory.Exists(Path.GetDirectoryName(params(3))) Then
                                MessageBox.Show("Érvénytelen könyvtárnév")
                                Exit Sub
                            Else
                                If String.IsNullOrEmpty(Path.GetFileName(params(3))) Then
                                    MessageBox.Show("A válasz fájl nevét kötelező megadni")
                                    Exit Sub
                                Else
                                    Dim ext As String = Path.GetExtension(params(3)).ToUpper

                                    If ext <> ".XML" And ext <> ".TXT" Then
                                        MessageBox.Show("A válasz fájl kiterjesztése TXT vagy XML lehet")
                                        Exit Sub
                                    Else
                                        ' With no fifth argument fullresponse is "", which
                                        ' produces the short transactionId output.
                                        If params.Length < 5 Then
                                            ManageAnnulment(params(2), params(3), "")
                                        Else
                                            If params(4).ToUpper = "FR" Then
                                                ManageAnnulment(params(2), params(3), params(4))
                                            Else
                                                MessageBox.Show("A kiegészítő paraméter csak FR - Full response értéket vehet fel")
                                                Exit Sub
                                            End If
                                        End If

                                    End If

                                End If

                            End If

                        End If

                    End If

                End If

            ' Expected form: MANAGEINVOICE, input XML file or directory, response file, then any
            ' number of FR, GZIP, E-HASH:value and CI options in any order.
            Case "MANAGEINVOICE"
                If params.Length < 3 Then
                    MessageBox.Show("Hiányzó XML elérési útvonal")
                    Exit Sub
                Else
                    If params.Length < 4 Then
                        MessageBox.Show("Hiányzó válasz útvonal")
                        Exit Sub
                    Else
                        If Not Directory.Exists(Path.GetDirectoryName(params(2))) Then
                            MessageBox.Show("Érvénytelen XML könyvtárnév")
                            Exit Sub
                        Else
                            If Not String.IsNullOrEmpty(Path.GetFileName(params(2))) Then
                                If Path.GetExtension(params(2)).ToUpper <> ".XML" Then
                                    MessageBox.Show("Az elküldendő fájl kiterjesztése csak XML lehet")
                                    Exit Sub
                                Else
                                    If Not File.Exists(params(2)) Then
                                        MessageBox.Show("Hiányzó XML fájl")
                                        Exit Sub
                                    End If
                                End If
                            End If

                            If Not Directory.Exists(Path.GetDirectoryName(params(3))) Then
                                MessageBox.Show("Érvénytelen könyvtárnév")
                                Exit Sub
                            Else
                                If String.IsNullOrEmpty(Path.GetFileName(params(3))) Then
                                    MessageBox.Show("A válasz fájl nevét kötelező megadni")
                                    Exit Sub
                                Else
                                    Dim ext As String = Path.GetExtension(params(3)).ToUpper

                                    If ext <> ".XML" And ext <> ".TXT" Then
                                        MessageBox.Show("A válasz fájl kiterjesztése TXT vagy XML lehet")
                                        Exit Sub
                                    Else
                                        ' Without options ManageInvoice gets Params = Nothing and
                                        ' keeps all its flags at their defaults.
                                        If params.Length < 5 Then
                                            ManageInvoice(params(2), params(3))
                                        Else

                                            ' Options start at index 4 because 0 is the
                                            ' executable, 1 the keyword, 2 the input and 3 the
                                            ' response path.
                                            For i As Short = 4 To params.Length - 1
                                                Dim curr As String = params(i).ToUpper
                                                ' For a token containing a colon only the part up to
                                                ' and including the first colon is compared;
                                                ' "e-hash:ABC" becomes "E-HASH:", while "FR:1"
                                                ' becomes "FR:" and is rejected.
                                                If curr.IndexOf(":") > -1 Then
                                                    curr = Left(curr, curr.IndexOf(":") + 1)
                                                End If
                                                ' The empty Case arms only accept the known options;
                                                ' their values are parsed again inside
                                                ' ManageInvoice.
                                                Select Case curr
                                                    Case "FR"

                                                    Case "GZIP"

                                                    Case "E-HASH:"

                                                    Case "CI"

                                                    ' One unknown option rejects the whole command
                                                    ' before any request is sent.
                                                    Case Else
                                                        Dim mess As String = "A kiegészítő paraméterek csak FR - Full response, GZIP - 'tömörítés', "
                                                        mess &= vbNewLine & "E-HASH: - electronicInvoiceHash és CI completenessIndicator értéket vehetnek fel"
                                                        MessageBox.Show(mess)
                                                        Exit Sub

                                                End Select
                                            Next
                                            ' The full argument array is passed, so ManageInvoice
                                            ' must read options from index 4 as well.
                                            ManageInvoice(params(2), params(3), params)
                                        End If

                                    End If

                                End If

                            End If

                        End If

                    End If

                End If

            ' Expected form: QUERYTRANSACTIONLIST, page number, from/to UTC range separated by
            ' "/", response file.
            Case "QUERYTRANSACTIONLIST"
                If params.Length < 3 Then
                    MessageBox.Show("Hiányzó lapszám")
                    Exit Sub
                Else
                    If params.Length < 4 Then
                        MessageBox.Show("Hiányzó UTC dátum paraméter")
                        Exit Sub
                    Else
                        If params.Length < 5 Then
                            MessageBox.Show("Hiányzó válaszfájl")
                            Exit Sub
                        Else
                            If Not Directory.Exists(Path.GetDirectoryName(params(4))) Then
                                MessageBox.Show("Érvénytelen könyvtárnév")
                                Exit Sub
                            Else
                                If String.IsNullOrEmpty(Path.GetFileName(params(4))) Then
                                    MessageBox.Show("A válasz fájl nevét kötelező megadni")
                                    Exit Sub
                                Else
                                    Dim ext As String = Path.GetExtension(params(4)).ToUpper

                                    If ext <> ".XML" And ext <> ".TXT" Then
                                        MessageBox.Show("A válasz fájl kiterjesztése csak TXT vagy XML lehet")
                                        Exit Sub
                                    Else
                                        ' CType throws for a non-integer page; the exception is
                                        ' shown by Main's Catch.
                                        QueryTransactionList(CType(params(2), Integer), params(3), params(4))
                                    End If

                                End If

                            End If

                        End If

                    End If

                End If

            ' Expected form: QUERYTRANSACTIONSTATUS, transaction ID, response file, then optional
            ' FR and OR in either order.
            Case "QUERYTRANSACTIONSTATUS"
                If params.Length < 3 Then
                    MessageBox.Show("Hiányzó Tranzakció ID")
                    Exit Sub
                Else
                    If params.Length < 4 Then
                        MessageBox.Show("Hiányzó válaszútvonal")
                        Exit Sub
                    Else
                        If Not Directory.Exists(Path.GetDirectoryName(params(3))) Then
                            MessageBox.Show("Érvénytelen könyvtárnév")
                            Exit Sub
                        Else
                            If String.IsNullOrEmpty(Path.GetFileName(params(3))) Then
                                MessageBox.Show("A válasz fájl nevét kötelező megadni")
                                Exit Sub
                            Else
                                Dim ext As String = Path.GetExtension(params(3)).ToUpper

                                If ext <> ".XML" And ext <> ".TXT" Then
                                    MessageBox.Show("A válasz fájl kiterjesztése TXT vagy XML lehet")
                                    Exit Sub
                                Else
                                    If params.Length < 5 Then
                                        ' With no options fullresponse is " ", which never equals
                                        ' "FR", so an XML response holds the processing-results
                                        ' XML rather than the raw response.
                                        QueryTransactionStatus(params(2), params(3), " ", "")
                                    Else
                                        ' Exactly one option: FR goes to fullresponse, OR to
                                        ' originalrequest, anything else is rejected.
                                        If params.Length < 6 Then
                                            If params(4).ToUpper = "FR" Then
                                                QueryTransactionStatus(params(2), params(3), params(4), "")
                                            ElseIf params(4).ToUpper = "OR" Then
                                                QueryTransactionStatus(params(2), params(3), "", params(4))
                                            Else
                                                MessageBox.Show("A kiegészítő paraméterek csak FR - Full response és OR - OriginalRequest értéket vehetnek fel")
                                                Exit Sub
                                            End If
                                        End If
                                        ' Two options are accepted in either order and reordered
                                        ' so FR always reaches fullresponse; for "OR FR" params(5)
                                        ' and params(4) are swapped. Arguments after the sixth are
                                        ' not checked.
                                        If params.Length > 5 Then
                                            If params(4).ToUpper = "FR" And params(5).ToUpper = "OR" Then
                                                QueryTransactionStatus(params(2), params(3), params(4), params(5))
                                            ElseIf params(5).ToUpper = "FR" And params(4).ToUpper = "OR" Then
                                                QueryTransactionStatus(params(2), params(3), params(5), params(4))
                                            Else
                                                MessageBox.Show("A kiegészítő paraméterek csak FR - Full response és OR - OriginalRequest értéket vehetnek fel")
                                                Exit Sub
                                            End If
                                        End If

                                    End If

                                End If

                            End If

                        End If

                    End If

                End If

            ' Expected form: QUERYTAXPAYER, tax number, response file, optional FR. The tax number
            ' is passed on without checking its format.
            Case "QUERYTAXPAYER"
                If params.Length < 3 Then
                    MessageBox.Show("Hiányzó adószám")
                    Exit Sub
                Else
                    If params.Length < 4 Then
                        MessageBox.Show("Hiányzó válaszútvonal")
                        Exit Sub
                    Else
                        If Not Directory.Exists(Path.GetDirectoryName(params(3))) Then
                            MessageBox.Show("Érvénytelen könyvtárnév")
                            Exit Sub
                        Else
                            If String.IsNullOrEmpty(Path.GetFileName(params(3))) Then
                                MessageBox.Show("A válasz fájl nevét kötelező megadni")
                                Exit Sub
                            Else
                                Dim ext As String = Path.GetExtension(params(3)).ToUpper

                                If ext <> ".XML" And ext <> ".TXT" Then
                                    MessageBox.Show("A válasz fájl kiterjesztése TXT vagy XML lehet")
                                    Exit Sub
                                Else
                                    If params.Length < 5 Then
                                        QueryTaxpayer(params(2), params(3), "")
                                    Else
                                        If params(4).ToUpper = "FR" Then
                                            QueryTaxpayer(params(2), params(3), params(4))
                                        Else
                                            MessageBox.Show("A kiegészítő paraméter csak FR - Full response értéket vehet fel")
                                            Exit Sub
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If

            ' Expected form: QUERYINVOICECHAINDIGEST, page, invoice number, direction (OUT, IN or
            ' IN:taxnumber), response file; all five must be present before the paths are checked.
            Case "QUERYINVOICECHAINDIGEST"
                If params.Length < 3 Then
                    MessageBox.Show("Hiányzó lapszám")
                    Exit Sub
                Else
                    If params.Length < 4 Then
                        MessageBox.Show("Hiányzó számlaszám / paraméter")
                        Exit Sub
                    Else
                        If params.Length < 5 Then
                            MessageBox.Show("Hiányzó irány / paraméter")
                            Exit Sub
                        Else
                            If params.Length < 6 Then
                                MessageBox.Show("Hiányzó válaszfájl")
                                Exit Sub
                            Else
                                If Not Directory.Exists(Path.GetDirectoryName(params(5))) Then
                                    MessageBox.Show("Érvénytelen könyvtárnév")
                                    Exit Sub
                                Else
                                    If String.IsNullOrEmpty(Path.GetFileName(params(5))) Then
                                        MessageBox.Show("A válasz fájl nevét kötelező megadni")
                                        Exit Sub
                                    Else
                                        Dim ext As String = Path.GetExtension(params(5)).ToUpper

                                        If ext <> ".XML" And ext <> ".TXT" Then
                                            MessageBox.Show("A válasz fájl kiterjesztése TXT vagy XML lehet")
                                            Exit Sub
                                        Else
                                            ' The direction string is passed unparsed;
                                            ' QueryInvoiceChainDigest maps it and extracts any tax
                                            ' number after the colon.
                                            QueryInvoiceChainDigest(CInt(params(2)), params(3), params(4), params(5))
                                        End If
                                    End If

                                End If

                            End If

                        End If

                    End If

                End If

            ' Same argument layout as QUERYINVOICECHAINDIGEST; the page is converted and passed
            ' even though the check request is built from the invoice number and direction.
            Case "QUERYINVOICECHECK"
                If params.Length < 3 Then
                    MessageBox.Show("Hiányzó lapszám")
                    Exit Sub
                Else
                    If params.Length < 4 Then
                        MessageBox.Show("Hiányzó számlaszám / paraméter")
                        Exit Sub
                    Else
                        If params.Length < 5 Then
                            MessageBox.Show("Hiányzó irány / paraméter")
                            Exit Sub
                        Else
                            If params.Length < 6 Then
                                MessageBox.Show("Hiányzó válaszfájl")
                                Exit Sub
                            Else
                                If Not Directory.Exists(Path.GetDirectoryName(params(5))) Then
                                    MessageBox.Show("Érvénytelen könyvtárnév")
                                    Exit Sub
                                Else
                                    If String.IsNullOrEmpty(Path.GetFileName(params(5))) Then
                                        MessageBox.Show("A válasz fájl nevét kötelező megadni")
                                        Exit Sub
                                    Else
                                        Dim ext As String = Path.GetExtension(params(5)).ToUpper

                                        If ext <> ".XML" And ext <> ".TXT" Then
                                            MessageBox.Show("A válasz fájl kiterjesztése csak TXT vagy XML lehet")
                                            Exit Sub
                                        Else
                                            QueryInvoiceCheck(CInt(params(2)), params(3), params(4), params(5))
                                        End If
                                    End If
                                    Exit Sub
                                End If

                            End If

                        End If

                    End If

                End If

            ' Expected form: QUERYINVOICEDATA, page, invoice number, direction, response file,
            ' optional GIX.
            Case "QUERYINVOICEDATA"
                If params.Length < 3 Then
                    MessageBox.Show("Hiányzó lapszám")
                    Exit Sub
                Else
                    If params.Length < 4 Then
                        MessageBox.Show("Hiányzó számlaszám / paraméter")
                        Exit Sub
                    Else
                        If params.Length < 5 Then
                            MessageBox.Show("Hiányzó irány / paraméter")
                            Exit Sub
                        Else
                            ' params(3) is treated as a file path only when it contains
                            ' "PARAMS.TXT"; then its directory and the file must exist. Otherwise
                            ' it is used as an invoice number.
                            If params(3).ToUpper.Contains("PARAMS.TXT") Then
                                If Not Directory.Exists(Path.GetDirectoryName(params(3))) Then
                                    MessageBox.Show("Érvénytelen könyvtárnév")
                                    Exit Sub
                                ElseIf Not File.Exists(params(3)) Then
                                    MessageBox.Show("Hiányzó paraméter fájl")
                                    Exit Sub
                                End If
                            End If
                            If params.Length < 6 Then
                                MessageBox.Show("Hiányzó válaszfájl")
                                Exit Sub
                            Else
                                If Not Directory.Exists(Path.GetDirectoryName(params(5))) Then
                                    MessageBox.Show("Érvénytelen könyvtárnév")
                                    Exit Sub
                                Else
                                    If String.IsNullOrEmpty(Path.GetFileName(params(5))) Then
                                        MessageBox.Show("A válasz fájl nevét kötelező megadni")
                                        Exit Sub
                                    Else
                                        Dim ext As String = Path.GetExtension(params(5)).ToUpper

                                        If ext <> ".XML" And ext <> ".TXT" Then
                                            MessageBox.Show("A válasz fájl kiterjesztése csak TXT vagy XML lehet")
                                            Exit Sub
                                        Else
                                            ' Without a seventh argument gi is "", so no invoice
                                            ' XML file is written next to the response.
                                            If params.Length < 7 Then
                                                QueryInvoiceData(CInt(params(2)), params(3), params(4), params(5), "")
                                            Else
                                                If params.Length < 8 Then
                                                    ' GIX, in any case, is the only accepted extra
                                                    ' option; it asks QueryInvoiceData for an additional
                                                    ' _xml.xml file.
                                                    If params(6).ToUpper = "GIX" Then
                                                        QueryInvoiceData(CInt(params(2)), params(3), params(4), params(5), params(6))
                                                    Else
                                                        MessageBox.Show("A kiegészítő paraméterek csak GIX - Get Invoice Xml értéket vehetnek fel")
                                                        Exit Sub
                                                    End If
                                                End If

                                            End If
                                        End If
                                        Exit Sub
                                    End If

                                End If

                            End If

                        End If

                    End If

                End If

            ' Expected form: QUERYINVOICEDIGEST, page, direction, parameter file, response file.
            Case "QUERYINVOICEDIGEST"
                If params.Length < 3 Then
                    MessageBox.Show("Hiányzó lapszám")
                    Exit Sub
                Else
                    If params.Length < 4 Then
                        MessageBox.Show("Hiányzó irány")
                        Exit Sub
                    Else

                        ' AndAlso keeps params(4) from being read when it is missing; the file
                        ' checks apply only when the name contains "PARAMS.TXT", otherwise the
                        ' value goes unchecked to AddParamFromFile.
                        If params.Length > 4 AndAlso params(4).ToUpper.Contains("PARAMS.TXT") Then
                            If Not Directory.Exists(Path.GetDirectoryName(params(4))) Then
                                MessageBox.Show("Érvénytelen könyvtárnév")
                                Exit Sub
                            ElseIf Not File.Exists(params(4)) Then
                                MessageBox.Show("Hiányzó paraméter fájl")
                                Exit Sub
                            End If
                        End If

                        If params.Length < 6 Then
                            MessageBox.Show("Hiányzó válaszfájl")
                            Exit Sub
                        Else
                            If Not Directory.Exists(Path.GetDirectoryName(params(5))) Then
                                MessageBox.Show("Érvénytelen könyvtárnév")
                                Exit Sub
                            Else
                                If String.IsNullOrEmpty(Path.GetFileName(params(5))) Then
                                    MessageBox.Show("A válasz fájl nevét kötelező megadni")
                                    Exit Sub
                                Else
                                    Dim ext As String = Path.GetExtension(params(5)).ToUpper

                                    If ext <> ".XML" And ext <> ".TXT" Then
                                        MessageBox.Show("A válasz fájl kiterjesztése csak TXT vagy XML lehet")
                                        Exit Sub
                                    Else
                                        ' Argument order maps as page = params(2), direction =
                                        ' params(3), parameter file = params(4), response =
                                        ' params(5).
                                        QueryInvoiceDigest(CInt(params(2)), params(3), params(4), params(5))
                                    End If
                                    Exit Sub
                                End If

                            End If

                        End If

                    End If

                End If

            ' Expected form: VIEW and an existing TXT or XML file; the file is only displayed,
            ' nothing is written.
            Case "VIEW"
                If params.Length < 3 Then
                    MessageBox.Show("Hiányzó fájl elérési útvonal")
                    Exit Sub
                Else
                    If Not Directory.Exists(Path.GetDirectoryName(params(2))) Then
                        MessageBox.Show("Érvénytelen könyvtárnév")
                        Exit Sub
                    Else
                        Dim ext As String = Path.GetExtension(params(2)).ToUpper

                        If ext <> ".XML" And ext <> ".TXT" Then
                            MessageBox.Show("A fájl kiterjesztése TXT vagy XML lehet")
                            Exit Sub
                        Else
                            If Not File.Exists(params(2)) Then
                                MessageBox.Show("Hiányzó fájl")
                                Exit Sub
                            End If
                            viewer(params(2))
                        End If

                    End If

                End If

            ' Every argument after the keyword is a file; a file named MAIL.TXT becomes the
            ' message body and all other files become attachments.
            Case "MAIL"
                'MAIL  [C:\TMP\MAIL.TXT] [C:\TMP\RESPONSE:_1.XML]...[C:\TMP\RESPONSE_3.TXT]
                If params.Length < 3 Then
                    MessageBox.Show("Hiányzó fájl elérési útvonal[ak]")
                    Exit Sub
                Else

                    Dim attachments As New List(Of String)
                    Dim bodyFile As String = String.Empty
                    ' Each path must have an existing directory and file; the first bad path stops
                    ' the command before anything is sent.
                    For i As Integer = 2 To params.Length - 1
                        If Not Directory.Exists(Path.GetDirectoryName(params(i))) Then
                            MessageBox.Show("Érvénytelen könyvtárnév")
                            Exit Sub
                        Else
                            If Not File.Exists(params(i)) Then
                                MessageBox.Show("Hiányzó fájl")
                                Exit Sub
                            Else
                                Dim fName As String = Path.GetFileName(params(i))
                                ' The name is compared upper-cased, so "mail.txt" also counts as
                                ' the body. If several body files are given, the last one wins.
                                If fName.ToUpper = "MAIL.TXT" Then
                                    'Ez a body
                                    bodyFile = params(i)
                                Else
                                    'Ez egy melléklet
                                    attachments.Add(params(i))
                                End If
                            End If
                        End If

                    Next
                    ' When no MAIL.TXT was given, bodyFile stays empty and SendMail sends without
                    ' setting a body or subject.
                    SendMail(bodyFile, attachments)

                End If

            ' Expected form: VALIDATE, XML file or directory, response file that must be TXT,
            ' optional 3RD.
            Case "VALIDATE"
                If params.Length < 3 Then
                    MessageBox.Show("Hiányzó XML elérési útvonal")
                    Exit Sub
                Else
                    If params.Length < 4 Then
                        MessageBox.Show("Hiányzó válasz útvonal")
                        Exit Sub
                    Else
                        If Not Directory.Exists(Path.GetDirectoryName(params(2))) Then
                            MessageBox.Show("Érvénytelen XML könyvtárnév")
                            Exit Sub
                        Else
                            If Not String.IsNullOrEmpty(Path.GetFileName(params(2))) Then
                                If Path.GetExtension(params(2)).ToUpper <> ".XML" Then
                                    MessageBox.Show("Az elküldendő fájl kiterjesztése csak XML lehet")
                                    Exit Sub
                                ElseIf Not File.Exists(params(2)) Then
                                    MessageBox.Show("Hiányzó XML fájl")
                                    Exit Sub
                                End If
                            End If

                            If Not Directory.Exists(Path.GetDirectoryName(params(3))) Then
                                MessageBox.Show("Érvénytelen könyvtárnév")
                                Exit Sub
                            Else
                                If String.IsNullOrEmpty(Path.GetFileName(params(3))) Then
                                    MessageBox.Show("A válasz fájl nevét kötelező megadni")
                                    Exit Sub
                                Else
                                    If Path.GetExtension(params(3)).ToUpper <> ".TXT" Then
                                        MessageBox.Show("A válasz fájl kiterjesztése TXT lehet")
                                        Exit Sub
                                    Else
                                        If params.Length < 5 Then
                                            Validate(params(2), params(3))
                                        Else
                                            ' 3RD selects the other validator in Validate and
                                            ' requires the testToolUsing setting; when that
                                            ' setting is off only a message is shown and no
                                            ' response file is written.
                                            If params(4).ToUpper = "3RD" Then
                                                If My.Settings.OnlineSzamlaSettings.testToolUsing Then
                                                    Validate(params(2), params(3), params(4))
                                                Else
                                                    MessageBox.Show("A OnlinsSzamla.dll <testToolUsing> paramétere nincs beállítva")
                                                End If

                                            Else
                                                MessageBox.Show("A kiegészítő paraméter csak 3RD értéket vehet fel")
                                                Exit Sub
                                            End If
                                        End If
                                    End If

                                End If
                            End If
                        End If
                    End If
                End If

            ' Expected form: FILESHA256, input file of any type, TXT response file that receives
            ' the checksum.
            Case "FILESHA256"
                If params.Length < 3 Then
                    MessageBox.Show("Hiányzó fájl elérési útvonal")
                    Exit Sub
                Else
                    If params.Length < 4 Then
                        MessageBox.Show("Hiányzó válasz útvonal")
                        Exit Sub
                    Else
                        If Not Directory.Exists(Path.GetDirectoryName(params(2))) Then
                            MessageBox.Show("Érvénytelen könyvtárnév")
                            Exit Sub
                        Else
                            ' The input existence check runs only when the path has a file name
                            ' part.
                            If Not String.IsNullOrEmpty(Path.GetFileName(params(2))) Then
                                If Not File.Exists(params(2)) Then
                                    MessageBox.Show("Hiányzó fájl")
                                    Exit Sub
                                End If
                            End If

                            If Not Directory.Exists(Path.GetDirectoryName(params(3))) Then
                                MessageBox.Show("Érvénytelen könyvtárnév")
                                Exit Sub
                            Else
                                If String.IsNullOrEmpty(Path.GetFileName(params(3))) Then
                                    MessageBox.Show("A válasz fájl nevét kötelező megadni")
                                    Exit Sub
                                Else
                                    If Path.GetExtension(params(3)).ToUpper <> ".TXT" Then
                                        MessageBox.Show("A válasz fájl kiterjesztése TXT lehet")
                                        Exit Sub
                                    Else
                                        FileSHA256(params(2), params(3))
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            ' Opens the schema viewer; no further arguments are read.
            Case "XSD"
                XSDviewer()
            ' The settings object loaded in Main is passed in, so the editor works on the same
            ' instance this run uses.
            Case "SETTINGS"
                Settings(My.Settings.OnlineSzamlaSettings)
            ' Without a path the mode is shown in a message box; with a path it must be an
            ' existing directory plus a TXT file name.
            Case "STATUS"
                If params.Length < 3 Then
                    WriteStatus(Nothing)
                    Exit Sub
                End If

                If Not Directory.Exists(Path.GetDirectoryName(params(2))) Then
                    MessageBox.Show("Érvénytelen könyvtárnév")
                    Exit Sub
                Else
                    If String.IsNullOrEmpty(Path.GetFileName(params(2))) Then
                        MessageBox.Show("A válasz fájl nevét kötelező megadni")
                        Exit Sub
                    Else
                        If Path.GetExtension(params(2)).ToUpper <> ".TXT" Then
                            MessageBox.Show("A válasz fájl kiterjesztése TXT lehet")
                            Exit Sub
                        Else
                            WriteStatus(params(2))
                        End If

                    End If

                End If

            ' Same pattern as STATUS: no path shows the version dialog, a valid TXT path gets the
            ' version text written to it.
            Case "VERSION"

                If params.Length < 3 Then
                    WriteHistory(Nothing)
                    Exit Sub
                End If

                If Not Directory.Exists(Path.GetDirectoryName(params(2))) Then
                    MessageBox.Show("Érvénytelen könyvtárnév")
                    Exit Sub
                Else
                    If String.IsNullOrEmpty(Path.GetFileName(params(2))) Then
                        MessageBox.Show("A válasz fájl nevét kötelező megadni")
                        Exit Sub
                    Else
                        If Path.GetExtension(params(2)).ToUpper <> ".TXT" Then
                            MessageBox.Show("A válasz fájl kiterjesztése TXT lehet")
                            Exit Sub
                        Else
                            WriteHistory(params(2))
                        End If

                    End If

                End If

            ' Unknown keywords end with a message and no file.
            Case Else
                MessageBox.Show("Érvénytelen funkció paraméter")
                Exit Sub


        End Select
    End Sub

    ''' <summary>
    ''' Technikai érvénytelenítés beküldése
    ''' </summary>
    ''' <param name="xmlFile">XML fájl elérési útvonala</param>
    ''' <param name="responsepath">Válasz üzenet elérési útvonala</param>
    ''' <param name="fullresponse">Teljes válasz kérése</param>
    ''' <remarks></remarks>
    Private Shared Sub ManageAnnulment(ByVal xmlFile As String, ByVal responsepath As String, Optional ByVal fullresponse As String = "")
        'TokenExchange
        Dim exchangeToken As String = Nothing
        ' The exchange token is requested first; the annulment itself is only sent if this request
        ' returns a non-empty response.
        Dim exCall As New OnlineSzamla.SzlaTokenExchangeRequest
        Dim xml As String = exCall.GenXML
        exCall.Send(xml)
        If Not String.IsNullOrEmpty(exCall.response) Then
            exchangeToken = exCall.decodedExchangeToken
        Else
            ' On an empty token response the error file is written to the annulment's response
            ' path and the annulment is not attempted.
            WriteErrorResponse(exCall, responsepath)
            Exit Sub
        End If

        'ManageAnnulment
        Dim manCall As New OnlineSzamla.SzlaManageAnnulmentRequest
        ' An input ending in a separator loads every invoice XML from that directory; otherwise
        ' the single file is added.
        If String.IsNullOrEmpty(Path.GetFileName(xmlFile)) Then
            manCall.AddSzamlaXmlfromDirectory(xmlFile)
        Else
            manCall.AddSzamlaXmlfromFile(xmlFile)
        End If

        ' The token must be assigned before GenXML, because GenXML produces the string that is
        ' later sent unchanged.
        manCall.exchangeToken = exchangeToken
        xml = manCall.GenXML
        ' The request is saved before Send, so request.xml exists even when sending fails or
        ' returns nothing.
        If saveRequest Then saveTheRequest(xml, responsepath)
        manCall.Send(xml)
        If Not String.IsNullOrEmpty(manCall.response) Then
            ' The response file is written only when the result code text is "OK"; any other code
            ' leaves no file.
            If manCall.Transaction.result.funcCode.ToString = "OK" Then
                Dim writer As New StringBuilder
                ' The TXT form is two lines, the header "transactionid" and the ID, regardless of
                ' FR.
                If Path.GetExtension(responsepath).ToUpper = ".TXT" Then
                    writer.AppendLine("transactionid")
                    writer.AppendLine(manCall.Transaction.transactionId)
                Else
                    ' FR applies only to XML output and writes the raw service response instead of
                    ' the short element.
                    If fullresponse.ToUpper = "FR" Then
                        writer.Append(manCall.response)
                    Else
                        'XML struktura:
                        writer.AppendLine("<transactionId>")
                        ' The ID sits on its own line between the opening and closing tags, so
                        ' readers must trim whitespace from the element text.
                        writer.AppendLine(manCall.Transaction.transactionId)
                        writer.AppendLine("</transactionId>")
                    End If

                End If

                ' Passing False overwrites any earlier file; WriteLine adds one more line break
                ' after the builder's content.
                Dim sw As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(responsepath, False)
                sw.WriteLine(writer.ToString)
                sw.Close()
            End If
        Else
            ' An empty annulment response produces an error file in the format chosen by the
            ' response extension.
            WriteErrorResponse(manCall, responsepath)
        End If
    End Sub

    ''' <summary>
    ''' Számla technikai beküldése
    ''' </summary>
    ''' <param name="xmlFile">XML fájl elérési útvonala</param>
    ''' <param name="responsepath">Válasz üzenet elérési útvonala</param>
    ''' <param name="Params">Paraméterek</param>
    ''' <remarks></remarks>
    Private Shared Sub ManageInvoice(ByVal xmlFile As String, ByVal responsepath As String, Optional ByVal Params() As String = Nothing)
        ' All options default to off; they are only set when Menu passed the argument array.
        Dim GZipRequest As Boolean = False
        Dim fullresponse As Boolean = False
        Dim ehash As String = String.Empty
        Dim ci As Boolean = False

        If Params IsNot Nothing Then
            ' Index 4 is the first option because the array still holds the executable, keyword,
            ' input and response path.
            For i As Short = 4 To Params.Length - 1

                If Params(i).ToUpper = "GZIP" Then
                    GZipRequest = True
                End If

                If Params(i).ToUpper = "FR" Then
                    fullresponse = True
                End If

                ' The E-HASH value is taken from the upper-cased token, so "e-hash:ab12" yields
                ' "AB12"; the value is upper-cased before it reaches the request.
                If Params(i).ToUpper.Contains("E-HASH:") Then
                    ehash = Params(i).ToUpper.Replace("E-HASH:", "")

                End If

                ' CI is matched exactly; its flag is copied into the request's ci field below.
                If Params(i).ToUpper = "CI" Then
                    ci = True
                End If
            Next

        End If

        'TokenExchange
        Dim exchangeToken As String = Nothing
        ' Same token exchange as in ManageAnnulment: an empty response writes an error file and
        ' stops before the invoice request is built.
        Dim exCall As New OnlineSzamla.SzlaTokenExchangeRequest
        Dim xml As String = exCall.GenXML
        exCall.Send(xml)
        If Not String.IsNullOrEmpty(exCall.response) Then
            exchangeToken = exCall.decodedExchangeToken
        Else
            WriteErrorResponse(exCall, responsepath)
            Exit Sub
        End If

        'ManageInvoice
        Dim manCall As New OnlineSzamla.SzlaManageInvoiceRequest
        ' ci is always assigned, false when CI was not given.
        manCall.ci = ci

        ' ehash is only assigned when a non-empty value was given, so the request's own default
        ' stays otherwise.
        If Not String.IsNullOrEmpty(ehash) Then
            manCall.ehash = ehash
        End If

        ' The operation is picked from markers in the upper-cased path, checked in order:
        ' "_MODIFY" first, then "_STORNO", then "_ANNUL"; "C:\TMP\SZAMLA_MODIFY.XML" gives MODIFY,
        ' and a name with none of them stays CREATE.
        Dim operation As ManageInvoiceOperationType = ManageInvoiceOperationType.CREATE
        'ANNUL
        'MODIFY
        'STORNO
        If xmlFile.ToUpper.Contains("_MODIFY") Then
            operation = ManageInvoiceOperationType.MODIFY
        ElseIf xmlFile.ToUpper.Contains("_STORNO") Then
            operation = ManageInvoiceOperationType.STORNO
        ElseIf xmlFile.ToUpper.Contains("_ANNUL") Then
            operation = ManageInvoiceOperationType.CREATE
        End If

        ' Directory mode and file mode both receive the chosen operation and the GZIP flag, so
        ' every invoice in one call shares them.
        If String.IsNullOrEmpty(Path.GetFileName(xmlFile)) Then
            manCall.AddSzamlaXmlfromDirectory(xmlFile, operation, GZipRequest)
        Else
            manCall.AddSzamlaXmlfromFile(xmlFile, operation, GZipRequest)
        End If

        ' The token is set before GenXML so that the sent XML string can carry it.
        manCall.exchangeToken = exchangeToken
        xml = manCall.GenXML
        ' The request is saved only after all invoices and the token are in place, so the saved
        ' file matches what is sent.
        If saveRequest Then saveTheRequest(xml, responsepath)
        manCall.Send(xml)
        If Not String.IsNullOrEmpty(manCall.response) Then
            ' Only an OK result writes the response file; the output format follows the same rules
            ' as ManageAnnulment.
            If manCall.Transaction.result.funcCode.ToString = "OK" Then
                Dim writer As New StringBuilder
                If Path.GetExtension(responsepath).ToUpper = ".TXT" Then
                    writer.AppendLine("transactionid")
                    writer.AppendLine(manCall.Transaction.transactionId)
                Else
                    If fullresponse Then
                        writer.Append(manCall.response)
                    Else
                        'XML struktura:
                        writer.AppendLine("<transactionId>")
                        writer.AppendLine(manCall.Transaction.transactionId)
                        writer.AppendLine("</transactionId>")
                    End If
                End If

                Dim sw As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(responsepath, False)
                sw.WriteLine(writer.ToString)
                sw.Close()
            End If
        Else
            WriteErrorResponse(manCall, responsepath)
        End If
    End Sub

    ''' <summary>
    ''' Számla adatok lekérdezése láncban
    ''' </summary>
    ''' <param name="page">Lapszám</param>
    ''' <param name="szlaszam">Lánc első elemének száma</param>
    ''' <param name="direction">Szállított/beszállított</param>
    ''' <param name="responsepath">Válasz fájl elérési útvonala</param>
    ''' <param name="gi">Teljes válasz kérése</param>
    ''' <remarks></remarks>
    Private Shared Sub QueryInvoiceChainDigest(ByVal page As Integer, ByVal szlaszam As String, ByVal direction As String, ByVal responsepath As String, Optional ByVal gi As String = "")
        ' Query operations do not run a token exchange; the request is built, generated and sent
        ' directly.
        Dim invOp As New OnlineSzamla.SzlaQueryInvoiceChainDigestRequest()
        ' Only "OUT" (any case) maps to OUT; "IN", "IN:28040507" and any other text map to IN.
        Dim dirx As InvoiceDirectionType = IIf(direction.ToUpper = "OUT", InvoiceDirectionType.OUT, InvoiceDirectionType.IN)
        ' Values are set through Utils.SetPropertyEx with dotted property paths into the request's
        ' query object.
        Utils.SetPropertyEx(invOp, "page", page, True)
        Utils.SetPropertyEx(invOp, "invoiceChainQuery.invoiceNumber", szlaszam.Trim, True)
        Utils.SetPropertyEx(invOp, "invoiceChainQuery.invoiceDirection", dirx, True)
        ' A supplier tax number is read only for IN directions that contain a colon.
        If direction.ToUpper.StartsWith("IN") Then
            ' For "IN:28040507" the colon is at index 2, so Substring(3, 8) yields "28040507";
            ' fewer than eight characters after the colon throw ArgumentOutOfRangeException, and
            ' extra characters are dropped.
            If direction.Contains(":") Then
                'IN:28040507
                Dim st As String = direction.Substring(direction.IndexOf(":") + 1, 8)
                If Not String.IsNullOrEmpty(st) Then
                    'Szállítói adószám beállítása
                    Utils.SetPropertyEx(invOp, "invoiceChainQuery.TaxNumber", st, True)
                End If

            End If

        End If

        Dim xml As String = invOp.GenXML
        invOp.Send(xml)
        If Not String.IsNullOrEmpty(invOp.response) Then
            Dim writer As New StringBuilder
            ' An XML response path gets the raw response, pretty-printed through Utils.PrettyXML.
            If responsepath.ToUpper.Contains(".XML") Then
                writer.Append(invOp.response)
                Dim sw As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(responsepath, False)
                sw.WriteLine(Utils.PrettyXML(writer.ToString))
                sw.Close()
            Else
                ' The TXT summary is a header plus one value line, for example "1;3" when page 1
                ' of 3 was returned.
                writer.AppendLine("currentPage;availablePage")
                writer.Append(invOp.currentPage.ToString & ";")
                writer.Append(invOp.availablePage.ToString)
                Dim sw As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(responsepath, False)
                sw.WriteLine(writer.ToString)
                sw.Close()

                ' Chain elements go to a second file whose name replaces the extension, so
                ' "C:\TMP\VALASZ.TXT" becomes "C:\TMP\VALASZ_dig.txt"; it is written only when the
                ' array is not Nothing.
                Dim digest() As InvoiceChainElementType = invOp.getChainListArray

                If digest IsNot Nothing Then
                    sw = My.Computer.FileSystem.OpenTextFileWriter(responsepath.Replace(Path.GetExtension(responsepath), "_dig.txt"), False)
                    ' The elements are written semicolon-delimited, matching the separator of the
                    ' summary file.
                    sw.WriteLine(invOp.getChainListDelimited(True, ";"))
                    sw.Close()
                End If
            End If

        Else
            ' An empty response writes the error file in place of the query result.
            WriteErrorResponse(invOp, responsepath)
        End If

    End Sub

    ''' <summary>
    ''' Számla ellenőrzése
    ''' </summary>
    ''' <param name="page">Lapszám</param>
    ''' <param name="szlaszam">Számlaszám paraméterhez paraméter fájl</param>
    ''' <param name="responsepath">Válasz fájl elérési útvonala</param>
    ''' <param name="gi">Teljes válasz kérése</param>
    ''' <remarks></remarks>
    Private Shared Sub QueryInvoiceCheck(ByVal page As Integer, ByVal szlaszam As String, ByVal direction As String, ByVal responsepath As String, Optional ByVal gi As String = "")
        ' The check request is built only from invoice number, direction and optional supplier tax
        ' number.
        Dim invOp As New OnlineSzamla.SzlaQueryInvoiceCheckRequest()
        Dim dirx As InvoiceDirectionType = IIf(direction.ToUpper = "OUT", InvoiceDirectionType.OUT, InvoiceDirectionType.IN)
        Utils.SetPropertyEx(invOp, "invoiceNumberQuery.invoiceNumber", szlaszam.Trim, True)
        Utils.SetPropertyEx(invOp, "invoiceNumberQuery.invoiceDirection", dirx, True)
        If direction.ToUpper.StartsWith("IN") Then
            If direction.Contains(":") Then
                'IN:28040507
                Dim st As String = direction.Substring(direction.IndexOf(":") + 1, 8)
                If Not String.IsNullOrEmpty(st) Then
                    'Szállítói adószám beállítása
                    Utils.SetPropertyEx(invOp, "invoiceNumberQuery.supplierTaxNumber", st, True)
                End If

            End If

        End If


        Dim xml As String = invOp.GenXML
        invOp.Send(xml)
        If Not String.IsNullOrEmpty(invOp.response) Then
            Dim writer As New StringBuilder
            If responsepath.ToUpper.Contains(".XML") Then
                writer.Append(invOp.response)
                Dim sw As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(responsepath, False)
                sw.WriteLine(Utils.PrettyXML(writer.ToString))
                sw.Close()
            Else
                Dim sw As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(responsepath, False)
                ' The TXT result is a header and one row such as "True;Beküldött számla"; the
                ' Boolean is converted to "True" or "False" by string concatenation.
                writer.AppendLine("isFoundInvoice;message")
                writer.Append(invOp.isFoundInvoice & ";")
                If invOp.isFoundInvoice Then

                    writer.AppendLine("Beküldött számla")
                Else
                    writer.AppendLine("Számla nem található")
                End If
                sw.WriteLine(writer.ToString)
                sw.Close()
            End If
        Else
            WriteErrorResponse(invOp, responsepath)
        End If
    End Sub

    ''' <summary>
    ''' Számla adatok lekérdezése
    ''' </summary>
    ''' <param name="page">Lapszám</param>
    ''' <param name="szlaszam">Számlaszám paraméterhez paraméter fájl</param>
    ''' <param name="responsepath">Válasz fájl elérési útvonala</param>
    ''' <param name="gi">Teljes válasz kérése</param>
    ''' <remarks></remarks>
    Private Shared Sub QueryInvoiceData(ByVal page As Integer, ByVal szlaszam As String, ByVal direction As String, ByVal responsepath As String, Optional ByVal gi As String = "")
        Dim invOp As New OnlineSzamla.SzlaQueryInvoiceDataRequest()

        ' SetQuery is called before any property is set, so the values assigned below are not
        ' overwritten by it.
        invOp.SetQuery()


        Dim dirx As InvoiceDirectionType = IIf(direction.ToUpper = "OUT", InvoiceDirectionType.OUT, InvoiceDirectionType.IN)
        ' The invoice number is trimmed, so surrounding spaces from the command line do not reach
        ' the request.
        Utils.SetPropertyEx(invOp, "invoiceNumberQuery.invoiceNumber", szlaszam.Trim, True)
        Utils.SetPropertyEx(invOp, "invoiceNumberQuery.invoiceDirection", dirx, True)
        If direction.ToUpper.StartsWith("IN") Then
            If direction.Contains(":") Then
                'IN:28040507
                Dim st As String = direction.Substring(direction.IndexOf(":") + 1, 8)
                If Not String.IsNullOrEmpty(st) Then
                    'Szállítói adószám beállítása
                    Utils.SetPropertyEx(invOp, "invoiceNumberQuery.supplierTaxNumber", st, True)
                End If

            End If

        End If

        Dim xml As String = invOp.GenXML
        invOp.Send(xml)
        If Not String.IsNullOrEmpty(invOp.response) Then
            Dim writer As New StringBuilder
            If responsepath.ToUpper.Contains(".XML") Then
                writer.Append(invOp.response)
                Dim sw As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(responsepath, False)
                sw.WriteLine(Utils.PrettyXML(writer.ToString))
                sw.Close()
                ' With GIX and a returned result, the decoded invoice XML is also written
                ' pretty-printed to a file with "_xml.xml" in place of the extension, for example
                ' "VALASZ.XML" becomes "VALASZ_xml.xml".
                If invOp.InvoiceData IsNot Nothing AndAlso invOp.InvoiceData.invoiceDataResult IsNot Nothing AndAlso gi.ToUpper = "GIX" Then
                    sw = My.Computer.FileSystem.OpenTextFileWriter(responsepath.Replace(Path.GetExtension(responsepath), "_xml.xml"), False)
                    sw.WriteLine(Utils.PrettyXML(invOp.invoiceXML))
                    sw.Close()
                End If
            Else
                Dim sw As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(responsepath, False)
                ' The TXT file is always created and overwritten, but it gets delimited content
                ' only when a result is present; otherwise it is left empty.
                If invOp.InvoiceData.invoiceDataResult IsNot Nothing Then
                    sw.WriteLine(invOp.getInvoiceResultDelimited(True, ";"))
                End If
                sw.Close()


                ' The same GIX companion file is written in the TXT case, so either response
                ' format can produce it.
                If invOp.InvoiceData IsNot Nothing AndAlso invOp.InvoiceData.invoiceDataResult IsNot Nothing AndAlso gi.ToUpper = "GIX" Then
                    sw = My.Computer.FileSystem.OpenTextFileWriter(responsepath.Replace(Path.GetExtension(responsepath), "_xml.xml"), False)
                    sw.WriteLine(Utils.PrettyXML(invOp.invoiceXML))
                    sw.Close()
                End If

            End If

        Else
            WriteErrorResponse(invOp, responsepath)
        End If
    End Sub

    ''' <summary>
    ''' Beküldött tranzakciók lekérdezése
    ''' </summary>
    ''' <param name="page">Lapszám</param>
    ''' <param name="responsepath">Válasz fájl elérési útvonala</param>
    ''' <remarks></remarks>
    Private Shared Sub QueryTransactionList(ByVal page As Integer, ByVal utcdatetime As String, ByVal responsepath As String)
        'utcdatetime: tol/ig
        Dim invOp As New OnlineSzamla.SzlaQueryTransactionList()
        ' The page number is set directly on the request object rather than through SetPropertyEx.
        invOp.page = page
        ' The range is split at the first "/": "2020-02-01T06:46:42.000Z/2020-02-01T12:46:42.000Z"
        ' gives the two halves as from and to. Without a "/", Left gets length -1 and throws
        ' ArgumentException.
        Dim dateFrom As String = Left(utcdatetime, utcdatetime.IndexOf("/"))
        Dim dateTo As String = utcdatetime.Substring(utcdatetime.IndexOf("/") + 1)
        ' Each half is converted to DateTime by VB string conversion and then set through
        ' Utils.SetUTCProperty; an unparsable date throws InvalidCastException, which Main
        ' reports.
        Utils.SetUTCProperty(invOp, "insDate.dateTimeFrom", CType(dateFrom, DateTime), True)
        Utils.SetUTCProperty(invOp, "insDate.dateTimeTo", CType(dateTo, DateTime), True)

        Dim xml As String = invOp.GenXML
        invOp.Send(xml)
        If Not String.IsNullOrEmpty(invOp.response) Then
            Dim writer As New StringBuilder
            If responsepath.ToUpper.Contains(".XML") Then
                writer.Append(invOp.response)
                Dim sw As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(responsepath, False)
                sw.WriteLine(Utils.PrettyXML(writer.ToString))
                sw.Close()
            Else
                writer.AppendLine("currentPage;availablePage")
                writer.Append(invOp.currentPage.ToString & ";")
                writer.Append(invOp.availablePage.ToString)
                Dim sw As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(responsepath, False)
                sw.WriteLine(writer.ToString)
                sw.Close()


                ' The _tran.txt detail file is written only when the service reports at least one
                ' available page.
                If invOp.availablePage > 0 Then

                    sw = My.Computer.FileSystem.OpenTextFileWriter(responsepath.Replace(Path.GetExtension(responsepath), "_tran.txt"), False)
                    sw.WriteLine(invOp.getTransactionDelimited(True, ";"))
                    sw.Close()

                End If

            End If

        Else
            WriteErrorResponse(invOp, responsepath)
        End If
    End Sub

    ''' <summary>
    '''  Beküldött számla feldolgozás eredményének lekérdezése tranzakcióazonosító alapján 
    ''' </summary>
    ''' <param name="tranzakcioID">Tranzakció azonosító paraméter</param>
    ''' <param name="responsepath">Válasz fájl elérési útvonala</param>
    ''' <remarks></remarks>
    Private Shared Sub QueryTransactionStatus(ByVal tranzakcioID As String, ByVal responsepath As String, Optional ByVal fullresponse As String = Nothing, Optional ByVal originalrequest As String = "")
        Dim invOp As New OnlineSzamla.SzlaQueryTransactionStatus()
        'QUERYTRANSACTIONSTATUS  24KYOCEJVFDU
        invOp.SetTransactionID(tranzakcioID)

        ' OR sets both the value and its Specified flag; otherwise only the value is set to False
        ' and the Specified flag keeps its existing value.
        If originalrequest.ToUpper = "OR" Then
            invOp.returnOriginalRequest = True
            invOp.returnOriginalRequestSpecified = True
        Else
            invOp.returnOriginalRequest = False
        End If


        Dim xml As String = invOp.GenXML
        ' The status request is saved before Send when saveRequest is on.
        If saveRequest Then saveTheRequest(xml, responsepath)
        invOp.Send(xml)

        Dim writer As New StringBuilder

        If Not String.IsNullOrEmpty(invOp.response) Then
            ' Output is only produced for an OK result; a non-empty response with another code
            ' leaves no file.
            If invOp.InvoiceStatus.result.funcCode = FunctionCodeType.OK Then
                If invOp.InvoiceStatus.result.message IsNot Nothing Then
                    ' Any message attached to the OK result is shown in a dialog, which blocks
                    ' until dismissed before the file is written.
                    MessageBox.Show(invOp.InvoiceStatus.result.message)
                End If

                ' No processing results means no response file at all, even for an OK result.
                If invOp.InvoiceStatus.processingResults IsNot Nothing Then
                    If Path.GetExtension(responsepath).ToUpper = ".TXT" Then

                        Dim rows() As SzlaQueryTransactionStatus.StatusResultType = invOp.getProcessingResultArray


                        ' The TXT output is a semicolon header followed by one row per processing
                        ' result.
                        writer.AppendLine("index;invoiceNumber;invoiceStatus;message;messageType;validationErrorCode; validationResult")

                        ' Each row ends with a semicolon after validationResult, and invoiceStatus
                        ' is written as its enum name, not its number.
                        For Each defLine As SzlaQueryTransactionStatus.StatusResultType In rows
                            writer.Append(defLine.index.ToString & ";")
                            writer.Append(defLine.invoiceNumber & ";")
                            writer.Append([Enum].GetName(GetType(OnlineSzamla.InvoiceStatusType), defLine.invoiceStatus) & ";")
                            writer.Append(defLine.message & ";")
                            writer.Append(defLine.messageType & ";")
                            writer.Append(defLine.validationErrorCode & ";")
                            writer.AppendLine(defLine.validationResult & ";")
                        Next
                    Else
                        ' For XML, FR writes the raw response; any other value, including the " "
                        ' Menu passes when no option is given, writes only the processing-results
                        ' XML.
                        If fullresponse.ToUpper = "FR" Then
                            writer.Append(invOp.response)
                        Else
                            'XML struktura:
                            writer.AppendLine(invOp.GetProcessingresultsXml)
                        End If
                    End If

                    Dim sw As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(responsepath, False)
                    sw.WriteLine(writer.ToString)
                    sw.Close()
                End If
            End If


        Else
            WriteErrorResponse(invOp, responsepath)
        End If
    End Sub


    ''' <summary>
    ''' Page and direction are set directly, then the parameter file is loaded and SetParams runs;
    ''' both must come before GenXML so the generated XML includes the filters.
    ''' </summary>
    Private Shared Sub QueryInvoiceDigest(ByVal page As Integer, ByVal direction As String, ByVal paramfile As String, ByVal responsepath As String)
        Dim invOp As New OnlineSzamla.SzlaQueryInvoiceDigestrequest()
        invOp.page = page
        ' Only "OUT" maps to OUT; "IN" and any other text map to IN.
        invOp.invoiceDirection = IIf(direction.ToUpper = "OUT", InvoiceDirectionType.OUT, InvoiceDirectionType.IN)

        invOp.AddParamFromFile(paramfile)

        invOp.SetParams()
        Dim xml As String = invOp.GenXML
        invOp.Send(xml)
        If Not String.IsNullOrEmpty(invOp.response) Then
            Dim writer As New StringBuilder
            If responsepath.ToUpper.Contains(".XML") Then
                writer.Append(invOp.response)
                Dim sw As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(responsepath, False)
                sw.WriteLine(Utils.PrettyXML(writer.ToString))
                sw.Close()
            Else
                writer.AppendLine("currentPage;availablePage")
                writer.Append(invOp.currentPage.ToString & ";")
                writer.Append(invOp.availablePage.ToString)
                Dim sw As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(responsepath, False)
                sw.WriteLine(writer.ToString)
                sw.Close()

                ' Digest rows go to the "_dig.txt" companion file only when the array is not
                ' Nothing, the same naming as in QueryInvoiceChainDigest.
                Dim digestarray() As InvoiceDigestType = invOp.getDigestListArray()

                If digestarray IsNot Nothing Then
                    sw = My.Computer.FileSystem.OpenTextFileWriter(responsepath.Replace(Path.GetExtension(responsepath), "_dig.txt"), False)
                    sw.WriteLine(invOp.getDigestListDelimited(True, ";"))
                    sw.Close()
                End If
            End If

        Else
            WriteErrorResponse(invOp, responsepath)
        End If

    End Sub

    ''' <summary>
    ''' Adószám lekérdezése
    ''' </summary>
    ''' <param name="adoszam">Adószám paraméter</param>
    ''' <param name="responsepath">Válasz fájl elérési útvonala</param>
    ''' <remarks></remarks>
    Private Shared Sub QueryTaxpayer(ByVal adoszam As String, ByVal responsepath As String, Optional ByVal fullresponse As String = "")
        ' The tax number is passed as given; no token exchange or saved request is involved.
        Dim invOp As New OnlineSzamla.SzlaQueryTaxpayer()
        invOp.SetTaxNumber(adoszam)
        Dim xml As String = invOp.GenXML
        invOp.Send(xml)

        If Not String.IsNullOrEmpty(invOp.response) Then
            Dim writer As New StringBuilder
            If Path.GetExtension(responsepath).ToUpper = ".TXT" Then
                ' For TXT, FR writes the delimited taxpayer data; without FR a two-line validity
                ' and tax number pair is written.
                If fullresponse.ToUpper = "FR" Then
                    writer.Append(invOp.getTaxPayerDatasDelimited(True, ";"))
                Else
                    writer.AppendLine("taxpayerValidity;taxNumber")
                    ' IIf returns Object, and + with the ";" string concatenates, giving for
                    ' example "Érvényes;".
                    writer.Append(IIf(invOp.isValidTaxpayer, "Érvényes", "Érvénytelen") + ";")
                    ' The tax number echoed here is the command-line input, not a value read from
                    ' the response.
                    writer.AppendLine(adoszam)
                End If
            Else
                If fullresponse.ToUpper = "FR" Then
                    writer.Append(invOp.response)
                Else
                    'XML struktura:
                    writer.AppendLine("<taxpayerData>")
                    writer.AppendLine("<taxpayerValidity>")
                    writer.AppendLine(IIf(invOp.isValidTaxpayer, "Érvényes", "Érvénytelen"))
                    writer.AppendLine("</taxpayerValidity>")
                    writer.AppendLine("<taxNumber>")
                    writer.AppendLine(adoszam)
                    writer.AppendLine("</taxNumber>")
                    writer.AppendLine("</taxpayerData>")
                End If

            End If


            Dim sw As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(responsepath, False)
            sw.WriteLine(writer.ToString)
            sw.Close()

        Else
            WriteErrorResponse(invOp, responsepath)
        End If
    End Sub

    ''' <summary>
    ''' Token lekérdezése
    ''' </summary>
    ''' <param name="responsePath">Válasz üzenet elérási útvonala</param>
    ''' <remarks></remarks>
    Private Shared Sub TokenExchange(ByVal responsePath As String, Optional ByVal fullresponse As String = "")
        ' The token request is generated and can be saved before it is sent, the same order
        ' ManageInvoice uses.
        Dim exCall As New OnlineSzamla.SzlaTokenExchangeRequest
        Dim xml As String = exCall.GenXML
        If saveRequest Then saveTheRequest(xml, responsePath)

        exCall.Send(xml)
        If Not String.IsNullOrEmpty(exCall.response) Then
            Dim writer As New StringBuilder
            ' TXT output is the header "decodedExchangeToken" followed by the token; FR is ignored
            ' for TXT.
            If Path.GetExtension(responsePath).ToUpper = ".TXT" Then
                writer.AppendLine("decodedExchangeToken")
                writer.AppendLine(exCall.decodedExchangeToken)
            Else
                ' For XML, FR writes the raw response; otherwise the decoded token is wrapped in a
                ' decodedExchangeToken element.
                If fullresponse.ToUpper = "FR" Then
                    writer.Append(exCall.response)
                Else
                    'XML struktura:
                    '<decodedExchangeToken></decodedExchangeToken>
                    writer.AppendLine("<decodedExchangeToken>")
                    writer.AppendLine(exCall.decodedExchangeToken)
                    writer.AppendLine("</decodedExchangeToken>")
                End If

            End If

            Dim sw As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(responsePath, False)
            sw.WriteLine(writer.ToString)
            sw.Close()
        Else
            WriteErrorResponse(exCall, responsePath)
        End If

    End Sub


    ''' <summary>
    ''' Xml XSD validálás
    ''' </summary>
    ''' <param name="xmlfile"></param>
    ''' <param name="responsepath"></param>
    ''' <param name="utiltype">3RD választása esetén a loaderes validate </param>
    ''' <remarks></remarks>
    Private Shared Sub Validate(ByVal xmlfile As String, ByVal responsepath As String, Optional ByVal utiltype As String = "")
        Dim hibalista As String = Nothing
        ' 3RD selects Utils.XsdXmlValidate, any other value Utils.XsdXmlSchemaValidate; both check
        ' against Utils.XSDFilePath.
        If utiltype.ToUpper = "3RD" Then
            hibalista = Utils.XsdXmlValidate(xmlfile, Utils.XSDFilePath)
        Else
            hibalista = Utils.XsdXmlSchemaValidate(xmlfile, Utils.XSDFilePath)
        End If

        ' Whatever string the validator returns is written, overwriting any earlier content of the
        ' response file.
        Dim sw As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(responsepath, False)
        sw.WriteLine(hibalista)
        sw.Close()
    End Sub

    ''' <summary>
    ''' Fájl SHA256 checksum előállítása
    ''' </summary>
    ''' <param name="filePath">A fájl elérési útvonala</param>
    ''' <param name="responsepath">A válasz fájl elérési útvonala</param>
    ''' <remarks></remarks>
    Private Shared Sub FileSHA256(ByVal filePath As String, ByVal responsepath As String)
        ' The checksum string from Utils.FileSHA256 is written unchanged as a single line.
        Dim checksum As String = Utils.FileSHA256(filePath)
        Dim sw As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(responsepath, False)
        sw.WriteLine(checksum)
        sw.Close()
    End Sub

    ''' <summary>
    ''' Version historia beirása a fájlba
    ''' </summary>
    ''' <param name="responsePath"></param>
    ''' <remarks></remarks>
    Private Shared Sub WriteHistory(ByVal responsePath As String)
        ' Nothing selects the dialog; any path writes a "Modul információ" header, the three
        ' version lines and Utils.History.
        If responsePath IsNot Nothing Then
            Dim sw As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(responsePath, False)
            sw.WriteLine("Modul információ")
            sw.WriteLine(version & vbNewLine & creator & vbNewLine & created)
            sw.WriteLine(Utils.History)
            sw.Close()
        Else

            Dim writer As New StringBuilder
            ' The dialog text puts a blank line between the version lines and the history, which
            ' the file form does not have.
            writer.AppendLine(version & vbNewLine & creator & vbNewLine & created)
            writer.AppendLine()
            writer.AppendLine(Utils.History)
            Dim frm As New OnlineSzamla.frmFileViewer
            frm.RichTextBox1.Text = writer.ToString
            frm.Text = "Verzió információk"
            frm.ShowDialog()
        End If

    End Sub

    ''' <summary>
    ''' Reports the mode chosen in Main: TEST when Utils.tesztUsed is True. Nothing shows a message
    ''' box, a path writes a "status" header and the mode line.
    ''' </summary>
    Private Shared Sub WriteStatus(ByVal responsePath As String)
        If responsePath IsNot Nothing Then
            Dim sw As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(responsePath, False)
            sw.WriteLine("status")
            sw.WriteLine(IIf(OnlineSzamla.Utils.tesztUsed, "ONLINESZAMLA-TEST", "ONLINESZAMLA"))
            sw.Close()
        Else
            MessageBox.Show(IIf(OnlineSzamla.Utils.tesztUsed, "ONLINESZAMLA-TEST", "ONLINESZAMLA") + " üzemmód", "Üzenet", MessageBoxButtons.OK)
        End If
    End Sub


    Private Shared Sub viewer(ByVal fileName As String)

        ' Display is delegated to UIUtils.FileViewer; Menu has already checked that the file
        ' exists and is TXT or XML.
        UIUtils.FileViewer(fileName)
    End Sub

    Private Shared Sub SendMail(ByVal bodyfile As String, ByVal attachments As List(Of String))
        ' The mail object is always created and Send is always called, even when there is neither
        ' a body file nor an attachment.
        Dim smtp As New OnlineSzamla.SMTPEmail(True)
        If Not String.IsNullOrEmpty(bodyfile) Then
            Dim body As String = File.ReadAllText(bodyfile)
            Dim subject As String = String.Empty
            ' A subject is taken only when "</subject>" appears after position 0. For
            ' "<subject>Hi</subject> Text", idx is 11, the subject becomes "Hi", and the body
            ' becomes the text after the 10-character closing tag, trimmed to "Text".
            If body.IndexOf("</subject>") > 0 Then
                Dim idx As Integer = body.IndexOf("</subject>")
                subject = Left(body, idx)
                smtp.Subject = subject.Replace("<subject>", "")
                body = body.Substring(idx + 10).Trim
            End If
            ' Without a subject marker the whole file becomes the body and Subject keeps its
            ' default.
            smtp.Body = body
        End If
        ' Attachments are added in command-line order, since Menu collected them in that order.
        If attachments.Count > 0 Then
            smtp.AddAttachments(attachments)
        End If
        smtp.Send()
    End Sub

    Private Shared Sub Settings(ByVal appsettings As Object)
        ' The settings object loaded in Main is handed to UIUtils.Settings for editing.
        UIUtils.Settings(appsettings)
    End Sub

    Private Shared Sub XSDviewer()
        ' The schema viewer is opened with an empty string argument, so no file is preselected by
        ' this call.
        UIUtils.ShowViewer("")
    End Sub

    ''' <summary>
    ''' Válasz üzenet összeállítása hibák esetén
    ''' </summary>
    ''' <param name="request"></param>
    ''' <param name="responsepath"></param>
    ''' <remarks></remarks>
    Private Shared Sub WriteErrorResponse(ByVal request As Object, ByVal responsepath As String)
        ' request is Object and its errorresponse member is resolved by late binding at run time,
        ' so any request type exposing that member works here.
        Dim writer As New StringBuilder

        ' TXT gets the errors delimited with semicolons through Utils.writeErrorMessagesDelimited;
        ' XML gets the raw error response text.
        If Path.GetExtension(responsepath).ToUpper = ".TXT" Then
            writer.AppendLine(Utils.writeErrorMessagesDelimited(request, True, ";"))
        Else
            writer.AppendLine(request.errorresponse)
        End If

        Dim sw As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(responsepath, False)
        sw.WriteLine(writer.ToString)
        sw.Close()
    End Sub

    Private Shared Sub saveTheRequest(ByVal xml As String, ByVal responsepath As String)
        ' The request always goes to request.xml in the response's directory, so
        ' "C:\TMP\VALASZ.TXT" saves to "C:\TMP\request.xml", overwriting the file from any earlier
        ' call.
        Dim requestPath As String = Path.GetDirectoryName(responsepath) & "\request.xml"
        Dim sw As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(requestPath, False)
        sw.WriteLine(xml)
        sw.Close()
    End Sub

    ''' <summary>
    ''' Builds one object of type T per DataTable row through GetItem, keeping the row order.
    ''' </summary>
    Private Shared Function ConvertDataTable(Of T)(ByVal dt As DataTable) As List(Of T)
        Dim data As New List(Of T)()
        For Each row As DataRow In dt.Rows
            Dim item As T = GetItem(Of T)(row)
            data.Add(item)
        Next

        Return data
    End Function

    Private Shared Function GetItem(Of T)(ByVal dr As DataRow) As T

        Dim itemType As Type = GetType(T)

        ' Activator.CreateInstance(Of T) needs a public parameterless constructor; a type without
        ' one throws MissingMethodException.
        Dim obj As T = Activator.CreateInstance(Of T)()

        For Each column As DataColumn In dr.Table.Columns

            ' Properties are matched to columns by exact, case-sensitive name. Unmatched columns
            ' are skipped, unmatched properties keep their defaults, and a DBNull cell is passed
            ' to SetValue unchanged.
            Dim properties() As PropertyInfo = itemType.GetProperties()

            For Each prop As PropertyInfo In properties

                If prop.Name = column.ColumnName Then
                    prop.SetValue(obj, dr(column.ColumnName), Nothing)
                End If

            Next

        Next

        Return obj

    End Function
End Class
