''' <summary>
''' Az online számla szolgáltatás kéréseinek közös része: fejléc, felhasználó, aláírás,
''' szoftver blokk, küldés és a válasz fogadása
''' </summary>
Public MustInherit Class SzlaRequest
    Friend Shared ReadOnly Api As XNamespace = "http://schemas.nav.gov.hu/OSA/3.0/api"
    Friend Shared ReadOnly Common As XNamespace = "http://schemas.nav.gov.hu/NTCA/1.0/common"

    ''' <summary>A sikeres válasz XML szövege</summary>
    Public response As String
    ''' <summary>A hibaválasz XML szövege, vagy a hiba üzenete, ha nem jött válasz</summary>
    Public errorresponse As String

    ''' <summary>A művelet neve (pl. tokenExchange)</summary>
    Protected MustOverride ReadOnly Property Operation As String

    ''' <summary>A kérés saját törzse a szoftver blokk után</summary>
    Protected Overridable Function Body() As IEnumerable(Of XElement)
        Return New XElement() {}
    End Function

    ''' <summary>A műveletek hash-ei az aláíráshoz (beküldésnél)</summary>
    Protected Overridable Function OperationHashes() As String
        Return ""
    End Function

    ''' <summary>A sikeres válasz feldolgozása</summary>
    Protected MustOverride Sub ReadResponse(ByVal answer As XElement)

    ''' <summary>
    ''' A kérés XML összeállítása
    ''' </summary>
    Public Function GenXML() As String
        Dim requestId As String = "OLSZ" & Guid.NewGuid.ToString("N").Substring(0, 26).ToUpper
        Dim now As DateTime = DateTime.UtcNow
        Dim signature As String = Utils.SHA3Hex(requestId & now.ToString("yyyyMMddHHmmss", CultureInfo.InvariantCulture) & Utils.signKey & OperationHashes())
        Dim root As New XElement(Api + (Char.ToUpper(Operation(0)) & Operation.Substring(1) & "Request"),
            New XAttribute(XNamespace.Xmlns + "common", Common.NamespaceName),
            New XElement(Common + "header",
                New XElement(Common + "requestId", requestId),
                New XElement(Common + "timestamp", Utils.Wire(now)),
                New XElement(Common + "requestVersion", "3.0"),
                New XElement(Common + "headerVersion", "1.0")),
            New XElement(Common + "user",
                New XElement(Common + "login", Utils.login),
                New XElement(Common + "passwordHash", New XAttribute("cryptoType", "SHA-512"), Utils.SHA512Hex(Utils.password)),
                New XElement(Common + "taxNumber", Utils.taxNumber),
                New XElement(Common + "requestSignature", New XAttribute("cryptoType", "SHA3-512"), signature)),
            Utils.software,
            Body())
        Return "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbNewLine & root.ToString
    End Function

    ''' <summary>
    ''' A kérés küldése a használt rendszer címére; siker esetén response, különben errorresponse
    ''' </summary>
    Public Sub Send(ByVal xml As String)
        response = Nothing
        errorresponse = Nothing
        If Utils.tesztUsed AndAlso Utils.tesztWarning Then MessageBox.Show("Figyelem! A teszt rendszer van használatban.", "OnlineSzamla")
        Try
            Using wc As New WebClient
                wc.Encoding = Encoding.UTF8
                wc.Headers(HttpRequestHeader.ContentType) = "application/xml"
                wc.Headers(HttpRequestHeader.Accept) = "application/xml"
                Dim answer As String = wc.UploadString(If(Utils.tesztUsed, Utils.t_url, Utils.url).TrimEnd("/"c) & "/" & Operation, "POST", xml)
                ReadResponse(XElement.Parse(answer))
                response = answer
            End Using
        Catch ex As WebException When ex.Response IsNot Nothing
            Using sr As New StreamReader(ex.Response.GetResponseStream, Encoding.UTF8)
                errorresponse = sr.ReadToEnd
            End Using
        Catch ex As Exception
            errorresponse = ex.Message
        End Try
    End Sub
End Class

''' <summary>
''' A beküldések (számla, érvénytelenítés) közös része: cseretoken, műveletek, tranzakció
''' </summary>
Public MustInherit Class SzlaManageRequest
    Inherits SzlaRequest

    ''' <summary>A visszafejtett cseretoken</summary>
    Public exchangeToken As String
    ''' <summary>A válasz: eredmény és tranzakció azonosító</summary>
    Public Transaction As ManageResponseType
    ''' <summary>Műveletek: művelet neve és base64 adata</summary>
    Protected operations As New List(Of String())

    Protected Sub AddOperation(ByVal xmlFile As String, ByVal operationName As String, ByVal gzip As Boolean)
        Dim b() As Byte = File.ReadAllBytes(xmlFile)
        If gzip Then b = Utils.GZip(b, True)
        operations.Add(New String() {operationName, Convert.ToBase64String(b)})
    End Sub

    ''' <summary>A mappa XML fájljai név szerint</summary>
    Protected Shared Function XmlFiles(ByVal dir As String) As IEnumerable(Of String)
        Return Directory.GetFiles(dir).Where(Function(f) Path.GetExtension(f).ToUpper = ".XML").OrderBy(Function(f) f, StringComparer.Ordinal)
    End Function

    Protected Overrides Function OperationHashes() As String
        Return String.Concat(operations.Select(Function(o) Utils.SHA3Hex(o(0) & o(1))))
    End Function

    Protected Overrides Sub ReadResponse(ByVal answer As XElement)
        Transaction = Utils.FromXml(GetType(ManageResponseType), answer)
    End Sub
End Class
