''' <summary>
''' Az OnlineSzamla.dll futásidejű értékei és segédfüggvényei
''' </summary>
Public Class Utils
    ''' <summary>A használt technikai felhasználó adatai (Main tölti)</summary>
    Public Shared login As String
    Public Shared taxNumber As String
    Public Shared password As String
    Public Shared signKey As String
    ''' <summary>
    ''' decKey is the key AesDecrypt uses for the exchange token. Aes.Key accepts only 16, 24 or 32
    ''' bytes, so the UTF-8 form of this string must have one of those lengths or setting the key
    ''' throws.
    ''' </summary>
    Public Shared decKey As String
    ''' <summary>A teszt rendszer használata</summary>
    Public Shared tesztUsed As Boolean
    ''' <summary>Figyelmeztetés küldéskor teszt rendszer használatakor</summary>
    Public Shared tesztWarning As Boolean
    ''' <summary>Az éles és a teszt szolgáltatás címe</summary>
    Public Shared url As String
    Public Shared t_url As String
    ''' <summary>A kérések szoftver blokkja</summary>
    Public Shared software As XElement
    ''' <summary>A számla séma (InvoiceData.xsd) elérési útvonala</summary>
    Public Shared XSDFilePath As String

    ''' <summary>A modul verzió története</summary>
    Public Shared ReadOnly History As String =
        "OnlineSzamla.dll 3.0" & vbNewLine &
        "3.0 - Online Számla API v3.0 kliens: token, számla és technikai érvénytelenítés beküldés, lekérdezések" & vbNewLine &
        "3.0 - XSD validálás, XSD megtekintő, fájl SHA256, levélküldés, beállítások"

    ''' <summary>
    ''' Taken from SzlaRequest so that elements built by Initparams and ToXml land in the same
    ''' namespace as the rest of the request.
    ''' </summary>
    Private Shared ReadOnly Api As XNamespace = SzlaRequest.Api

    ''' <summary>
    ''' A futás paramétereinek beállítása: szolgáltatás címek, szoftver blokk, séma útvonal
    ''' </summary>
    Public Shared Sub Initparams()
        ' Must run before any request is built, since software stays Nothing until then. The
        ' developer tax number is picked by the tesztUsed value of the loaded settings, not by the
        ' tesztUsed field of this class. The schema is expected beside the assembly's own file.
        Dim s As AppSettings = New AppSettings().Load()
        url = s.url
        t_url = s.t_url
        XSDFilePath = Path.Combine(Path.GetDirectoryName(GetType(Utils).Assembly.Location), "InvoiceData.xsd")
        software = New XElement(Api + "software",
            New XElement(Api + "softwareId", "OLSZCOMMANDLINE321"),
            New XElement(Api + "softwareName", "OlszCommandline"),
            New XElement(Api + "softwareOperation", "LOCAL_SOFTWARE"),
            New XElement(Api + "softwareMainVersion", "3.21"),
            New XElement(Api + "softwareDevName", "VALVATRA"),
            New XElement(Api + "softwareDevContact", s.mailFrom),
            New XElement(Api + "softwareDevCountryCode", "HU"),
            New XElement(Api + "softwareDevTaxNumber", If(s.tesztUsed, s.t_taxNumber, s.taxNumber)))
    End Sub

    ''' <summary>
    ''' Bájtok nagybetűs hexadecimális alakja
    ''' </summary>
    Public Shared Function ToHex(ByVal b() As Byte) As String
        ' BitConverter gives dash-separated upper-case pairs such as "0A-FF"; removing the dashes
        ' leaves "0AFF", two characters per byte.
        Return BitConverter.ToString(b).Replace("-", "")
    End Function

    ''' <summary>
    ''' SHA-512 hash nagybetűs hex alakban (jelszó)
    ''' </summary>
    Public Shared Function SHA512Hex(ByVal s As String) As String
        Using h As SHA512 = SHA512.Create()
            ' Hashes the UTF-8 bytes; the 64-byte digest becomes 128 hex characters.
            Return ToHex(h.ComputeHash(Encoding.UTF8.GetBytes(s)))
        End Using
    End Function

    ''' <summary>
    ''' SHA3-512 hash nagybetűs hex alakban (kérés aláírás, számla hash)
    ''' </summary>
    Public Shared Function SHA3Hex(ByVal s As String) As String
        ' The 512-bit SHA3 digest is 64 bytes, which is why the output buffer is declared with
        ' upper bound 63. DoFinal writes from offset 0 and resets the digest.
        Dim d As New Org.BouncyCastle.Crypto.Digests.Sha3Digest(512)
        Dim b() As Byte = Encoding.UTF8.GetBytes(s)
        Dim r(63) As Byte
        d.BlockUpdate(b, 0, b.Length)
        d.DoFinal(r, 0)
        Return ToHex(r)
    End Function

    ''' <summary>
    ''' Fájl SHA256 checksum hex alakban
    ''' </summary>
    Public Shared Function FileSHA256(ByVal filePath As String) As String
        ' The file stream is hashed in pieces rather than loaded whole; both objects are disposed
        ' by the shared Using.
        Using h As SHA256 = SHA256.Create(), fs As FileStream = File.OpenRead(filePath)
            Return ToHex(h.ComputeHash(fs))
        End Using
    End Function

    ''' <summary>
    ''' AES-128 ECB visszafejtés (cseretoken)
    ''' </summary>
    Public Shared Function AesDecrypt(ByVal base64 As String, ByVal key As String) As String
        Using a As Aes = Aes.Create()
            ' ECB uses no IV, so only the key is set; the input is base64 and the plaintext is
            ' read as UTF-8. Bad base64 throws FormatException, and a wrong key usually fails the
            ' PKCS7 padding check with a CryptographicException.
            a.Mode = CipherMode.ECB
            a.Padding = PaddingMode.PKCS7
            a.Key = Encoding.UTF8.GetBytes(key)
            Dim b() As Byte = Convert.FromBase64String(base64)
            Return Encoding.UTF8.GetString(a.CreateDecryptor().TransformFinalBlock(b, 0, b.Length))
        End Using
    End Function

    ''' <summary>
    ''' GZIP tömörítés vagy kicsomagolás
    ''' </summary>
    Public Shared Function GZip(ByVal data() As Byte, ByVal compress As Boolean) As Byte()
        Using ms As New MemoryStream
            If compress Then
                ' The inner Using must close the GZipStream before ToArray, because the compressor
                ' writes its last block and the gzip trailer only on close. ToArray still works on
                ' the closed MemoryStream.
                Using z As New GZipStream(ms, CompressionMode.Compress)
                    z.Write(data, 0, data.Length)
                End Using
            Else
                ' Decompression reads from a separate stream over data and copies the result into
                ' ms.
                Using z As New GZipStream(New MemoryStream(data), CompressionMode.Decompress)
                    z.CopyTo(ms)
                End Using
            End If
            Return ms.ToArray
        End Using
    End Function

    ''' <summary>
    ''' Base64 adat szövegként, tömörített tartalomnál kicsomagolva
    ''' </summary>
    Public Shared Function DecodeData(ByVal base64 As String, ByVal compressed As Boolean) As String
        Dim b() As Byte = Convert.FromBase64String(base64)
        ' Compressed input is unpacked from gzip first, and only the unpacked bytes are decoded as
        ' UTF-8.
        If compressed Then b = GZip(b, False)
        Return Encoding.UTF8.GetString(b)
    End Function

    ''' <summary>
    ''' XML tagolt formázása
    ''' </summary>
    Public Shared Function PrettyXML(ByVal xml As String) As String
        ' Reparsing and ToString indent the elements; any XML declaration in the input is left out
        ' of the result.
        Return XDocument.Parse(xml).ToString
    End Function

    ''' <summary>
    ''' Paraméter fájl beolvasása: soronként útvonal=érték
    ''' </summary>
    Public Shared Function ReadParams(ByVal paramFile As String) As List(Of String())
        ' Lines without "=" are skipped. Splitting at the first "=" keeps any later ones in the
        ' value, so "a.b=x=y" gives {"a.b", "x=y"}. The line is trimmed as a whole, so spaces
        ' around "=" stay in both parts.
        Return File.ReadAllLines(paramFile).Where(Function(l) l.Contains("=")).Select(Function(l) l.Trim.Split(New Char() {"="c}, 2)).ToList
    End Function

    ''' <summary>
    ''' Érték beállítása pontokkal tagolt útvonalon (a.b.c); a hiányzó tagokat létrehozza,
    ''' és a létező [név]Specified tagot igazra állítja
    ''' </summary>
    Public Shared Sub SetPropertyEx(ByVal obj As Object, ByVal propertyPath As String, ByVal value As Object, ByVal ignoreCase As Boolean)
        ' Despite the name, the path is resolved over public instance fields, not properties;
        ' IgnoreCase is added only when asked.
        Dim flags As BindingFlags = BindingFlags.Public Or BindingFlags.Instance Or If(ignoreCase, BindingFlags.IgnoreCase, BindingFlags.Default)
        Dim parts() As String = propertyPath.Split("."c)
        For i As Integer = 0 To parts.Length - 1
            Dim f As FieldInfo = obj.GetType.GetField(parts(i).Trim, flags)
            ' The full path is reported, not just the failing segment.
            If f Is Nothing Then Throw New ArgumentException("Ismeretlen paraméter: " & propertyPath)
            If i < parts.Length - 1 Then
                ' For "a.b.c", empty fields a and b are filled with new instances made by their
                ' parameterless constructors, and c receives the converted value.
                If f.GetValue(obj) Is Nothing Then f.SetValue(obj, Activator.CreateInstance(f.FieldType))
                obj = f.GetValue(obj)
            Else
                f.SetValue(obj, ConvertTo(value, f.FieldType))
                ' The Specified lookup uses the real field name and is case-sensitive. A flag set
                ' here makes ToXml emit the field.
                Dim sp As FieldInfo = obj.GetType.GetField(f.Name & "Specified")
                If sp IsNot Nothing Then sp.SetValue(obj, True)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Időpont beállítása UTC-ként pontokkal tagolt útvonalon
    ''' </summary>
    Public Shared Sub SetUTCProperty(ByVal obj As Object, ByVal propertyPath As String, ByVal value As DateTime, ByVal ignoreCase As Boolean)
        ' The local time is turned into UTC first; ConvertTo then returns the DateTime unchanged
        ' because it already has the target type.
        SetPropertyEx(obj, propertyPath, value.ToUniversalTime, ignoreCase)
    End Sub

    Private Shared Function IsSimple(ByVal t As Type) As Boolean
        ' These types are written as a single text value; any other type, including nullable and
        ' other structures, is walked field by field.
        Return t.IsPrimitive OrElse t.IsEnum OrElse t Is GetType(String) OrElse t Is GetType(DateTime) OrElse t Is GetType(Decimal)
    End Function

    ''' <summary>
    ''' Érték átalakítása a cél típusra; felsorolásnál a név vagy az XML név is elfogadott
    ''' </summary>
    Private Shared Function ConvertTo(ByVal value As Object, ByVal t As Type) As Object
        ' Nothing, and values that already have the target type, are returned unchanged.
        If value Is Nothing OrElse t.IsInstanceOfType(value) Then Return value
        If t.IsEnum Then
            ' A string matches a member by its name ignoring case, or by its XmlEnum name exactly;
            ' for example, "cash" matches a member named CASH. Anything unmatched goes to
            ' Enum.ToObject, which accepts integral numbers and throws for strings.
            For Each f As FieldInfo In t.GetFields(BindingFlags.Public Or BindingFlags.Static)
                Dim xe As XmlEnumAttribute = f.GetCustomAttribute(Of XmlEnumAttribute)()
                If String.Equals(f.Name, value.ToString, StringComparison.OrdinalIgnoreCase) OrElse (xe IsNot Nothing AndAlso xe.Name = value.ToString) Then Return f.GetValue(Nothing)
            Next
            Return [Enum].ToObject(t, value)
        End If
        ' XmlConvert accepts "true", "false", "1" and "0"; lower-casing first lets "True" pass
        ' too.
        If t Is GetType(Boolean) Then Return XmlConvert.ToBoolean(value.ToString.ToLower)
        ' XML date-time text is parsed and the result is returned as UTC.
        If t Is GetType(DateTime) Then Return XmlConvert.ToDateTime(value.ToString, XmlDateTimeSerializationMode.Utc)
        ' Invariant culture, so "12.5" parses with a dot as the decimal separator whatever the
        ' machine locale.
        Return Convert.ChangeType(value, t, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Érték a szolgáltatás formájában: logikai true/false, időpont UTC, felsorolás XML neve
    ''' </summary>
    Public Shared Function Wire(ByVal v As Object) As String
        If TypeOf v Is Boolean Then Return If(CBool(v), "true", "false")
        ' ToUniversalTime treats an Unspecified kind as local time; the text has millisecond
        ' precision and a Z suffix.
        If TypeOf v Is DateTime Then Return CDate(v).ToUniversalTime.ToString("yyyy-MM-dd'T'HH:mm:ss.fff'Z'", CultureInfo.InvariantCulture)
        If TypeOf v Is [Enum] Then
            ' The XmlEnum name wins when present; otherwise the member name is written.
            Dim xe As XmlEnumAttribute = v.GetType.GetField(v.ToString).GetCustomAttribute(Of XmlEnumAttribute)()
            If xe IsNot Nothing Then Return xe.Name
        End If
        Return Convert.ToString(v, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Objektum XML elemmé alakítása (api névtér) a mezők sorrendjében; a Nothing és a
    ''' hamis [név]Specified mezők kimaradnak
    ''' </summary>
    Public Shared Function ToXml(ByVal name As String, ByVal value As Object) As XElement
        Dim e As New XElement(Api + name)
        ' Simple values become the element text. Everything else becomes one child per public
        ' field, in the order GetFields returns them.
        If IsSimple(value.GetType) Then
            e.Value = Wire(value)
            Return e
        End If
        For Each f As FieldInfo In value.GetType.GetFields()
            Dim sp As FieldInfo = value.GetType.GetField(f.Name & "Specified")
            ' Specified flags are never written themselves, and a field whose flag is false is
            ' omitted even when it holds a value.
            If f.Name.EndsWith("Specified") OrElse (sp IsNot Nothing AndAlso Not CBool(sp.GetValue(value))) Then Continue For
            Dim v As Object = f.GetValue(value)
            If v IsNot Nothing Then e.Add(ToXml(f.Name, v))
        Next
        Return e
    End Function

    ''' <summary>
    ''' XML elem beolvasása a típus mezőibe, helyi nevek alapján; tömbnél az ismétlődő
    ''' elemek, XmlArrayItem esetén a csomagoló elem gyermekei
    ''' </summary>
    Public Shared Function FromXml(ByVal t As Type, ByVal e As XElement) As Object
        ' Fields are matched by local name only, so the namespace of the input is ignored, but the
        ' case must match.
        If IsSimple(t) Then Return ConvertTo(e.Value, t)
        Dim o As Object = Activator.CreateInstance(t)
        For Each f As FieldInfo In t.GetFields()
            Dim items As IEnumerable(Of XElement) = e.Elements().Where(Function(c) c.Name.LocalName = f.Name)
            If f.FieldType.IsArray Then
                Dim ai As XmlArrayItemAttribute = f.GetCustomAttribute(Of XmlArrayItemAttribute)()
                ' With XmlArrayItem whose ElementName is "line", the wrapper element named after
                ' the field is opened and its "line" children become the items. Without the
                ' attribute, each repeated sibling with the field's name is one item.
                If ai IsNot Nothing Then items = items.Elements().Where(Function(c) c.Name.LocalName = ai.ElementName)
                Dim list As XElement() = items.ToArray
                ' When nothing matches, the array field keeps its default Nothing instead of
                ' getting an empty array.
                If list.Length > 0 Then
                    Dim arr As Array = Array.CreateInstance(f.FieldType.GetElementType, list.Length)
                    For i As Integer = 0 To list.Length - 1
                        arr.SetValue(FromXml(f.FieldType.GetElementType, list(i)), i)
                    Next
                    f.SetValue(o, arr)
                End If
            ElseIf items.Any Then
                ' Only the first matching element is read; missing elements leave the field at its
                ' default.
                f.SetValue(o, FromXml(f.FieldType, items.First))
            End If
        Next
        Return o
    End Function

    ''' <summary>
    ''' A típus egyszerű mezőinek neve és értéke, a beágyazott típusok mezőivel együtt
    ''' </summary>
    Public Shared Sub Flatten(ByVal t As Type, ByVal o As Object, ByVal names As List(Of String), ByVal values As List(Of String))
        For Each f As FieldInfo In t.GetFields()
            If f.FieldType.IsArray Then Continue For
            ' With o Nothing every value is empty, which Delimited uses to collect the column
            ' names only.
            Dim v As Object = If(o Is Nothing, Nothing, f.GetValue(o))
            If IsSimple(f.FieldType) Then
                names.Add(f.Name)
                values.Add(If(v Is Nothing, "", Wire(v)))
            Else
                ' Nested objects add their fields in place, depth first, so the columns of a
                ' nested type sit between the fields before and after it.
                Flatten(f.FieldType, v, names, values)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Elemek tagolt szövegként: fejléc sor és elemenként egy sor
    ''' </summary>
    Public Shared Function Delimited(ByVal items As IEnumerable, ByVal t As Type, ByVal header As Boolean, ByVal separator As String) As String
        Dim sb As New StringBuilder
        Dim names As New List(Of String)
        ' Header and rows walk the same fields in the same order, so the column counts line up.
        Flatten(t, Nothing, names, New List(Of String))
        If header Then sb.AppendLine(String.Join(separator, names))
        If items IsNot Nothing Then
            For Each item As Object In items
                Dim values As New List(Of String)
                Flatten(t, item, New List(Of String), values)
                sb.AppendLine(String.Join(separator, values))
            Next
        End If
        Return sb.ToString
    End Function

    ''' <summary>
    ''' A hibaválasz tagolt szövegként: fejléc, az eredmény sora és validációs üzenetenként egy sor
    ''' </summary>
    Public Shared Function writeErrorMessagesDelimited(ByVal request As Object, ByVal header As Boolean, ByVal separator As String) As String
        Dim sb As New StringBuilder
        If header Then sb.AppendLine(String.Join(separator, "funcCode", "errorCode", "message"))
        Dim x As XElement
        Try
            ' errorresponse is read late-bound. Text that is not XML is written whole into the
            ' third column, after two empty ones.
            x = XElement.Parse(request.errorresponse)
        Catch ex As XmlException
            sb.AppendLine(separator & separator & request.errorresponse)
            Return sb.ToString
        End Try
        ' Joins the texts of all direct children with the given local name; a missing child gives
        ' "".
        Dim v = Function(e As XElement, n As String) String.Concat(e.Elements().Where(Function(c) c.Name.LocalName = n).Select(Function(c) c.Value))
        ' Result elements are found at any depth. Then every element whose local name ends in
        ' ValidationMessages gets a row, so technical and business messages are both listed.
        For Each r As XElement In x.Descendants().Where(Function(c) c.Name.LocalName = "result")
            sb.AppendLine(String.Join(separator, v(r, "funcCode"), v(r, "errorCode"), v(r, "message")))
        Next
        For Each r As XElement In x.Descendants().Where(Function(c) c.Name.LocalName.EndsWith("ValidationMessages"))
            sb.AppendLine(String.Join(separator, v(r, "validationResultCode"), v(r, "validationErrorCode"), v(r, "message")))
        Next
        Return sb.ToString
    End Function

    ''' <summary>
    ''' XSD validálás olvasás közben (XmlReader); soronként egy hiba, érvényes XML esetén üres
    ''' </summary>
    Public Shared Function XsdXmlSchemaValidate(ByVal xmlFile As String, ByVal xsdFile As String) As String
        Dim hibak As New StringBuilder
        Dim st As New XmlReaderSettings With {.ValidationType = ValidationType.Schema}
        st.Schemas.Add(Nothing, xsdFile)
        ' With a handler attached, schema errors are collected instead of thrown, and reading
        ' continues.
        AddHandler st.ValidationEventHandler, Sub(s, e) hibak.AppendLine(Hiba(e.Exception.LineNumber, e.Exception.LinePosition, e.Message))
        Try
            Using r As XmlReader = XmlReader.Create(xmlFile, st)
                ' Reading to the end is what runs the validation. A well-formedness error stops
                ' the read with an XmlException; errors collected before it are kept.
                While r.Read()
                End While
            End Using
        Catch ex As XmlException
            hibak.AppendLine(Hiba(ex.LineNumber, ex.LinePosition, ex.Message))
        End Try
        Return hibak.ToString
    End Function

    ''' <summary>
    ''' XSD validálás a betöltött dokumentumon (3RD); soronként egy hiba, érvényes XML esetén üres
    ''' </summary>
    Public Shared Function XsdXmlValidate(ByVal xmlFile As String, ByVal xsdFile As String) As String
        Dim hibak As New StringBuilder
        Dim schemas As New Schema.XmlSchemaSet
        schemas.Add(Nothing, xsdFile)
        Try
            ' SetLineInfo makes the loaded nodes carry positions, so the sender in the handler can
            ' report them; without it the position reads as 0.
            Dim doc As XDocument = XDocument.Load(xmlFile, LoadOptions.SetLineInfo)
            Schema.Extensions.Validate(doc, schemas, Sub(s, e)
                                                         Dim li As IXmlLineInfo = TryCast(s, IXmlLineInfo)
                                                         hibak.AppendLine(Hiba(If(li Is Nothing, 0, li.LineNumber), If(li Is Nothing, 0, li.LinePosition), e.Message))
                                                     End Sub)
        Catch ex As XmlException
            ' Only load errors land here; schema errors go through the handler.
            hibak.AppendLine(Hiba(ex.LineNumber, ex.LinePosition, ex.Message))
        End Try
        Return hibak.ToString
    End Function

    Private Shared Function Hiba(ByVal line As Integer, ByVal pos As Integer, ByVal message As String) As String
        Return "Sor: " & line & ", pozíció: " & pos & ", hiba: " & message
    End Function
End Class
