' Stand-in for the Hungarian tax authority's online invoice service (interface v3.0), used for runs and tests only.
' Usage: NavServer PORT [DATA_DIR]; DATA_DIR holds users.xml and taxpayers.xml. State lives in memory only.
Option Strict Off
Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml.Linq

Module NavServer
    ReadOnly A As XNamespace = "http://schemas.nav.gov.hu/OSA/3.0/api"
    ReadOnly C As XNamespace = "http://schemas.nav.gov.hu/NTCA/1.0/common"
    ReadOnly B As XNamespace = "http://schemas.nav.gov.hu/OSA/3.0/base"
    ReadOnly D As XNamespace = "http://schemas.nav.gov.hu/OSA/3.0/data"
    ReadOnly N As XNamespace = "http://schemas.nav.gov.hu/OSA/3.0/annul"
    ReadOnly Ops As String() = {"tokenExchange", "manageInvoice", "manageAnnulment", "queryInvoiceCheck", "queryInvoiceData",
        "queryInvoiceDigest", "queryInvoiceChainDigest", "queryTransactionStatus", "queryTransactionList", "queryTaxpayer"}
    ' Invoice store fields read from the document (local-name paths), in invoiceDigest order.
    ReadOnly Paths As New Dictionary(Of String, String) From {
        {"invoiceNumber", "invoiceNumber"}, {"invoiceCategory", "invoiceCategory"}, {"invoiceIssueDate", "invoiceIssueDate"},
        {"supplierTaxNumber", "supplierTaxNumber/taxpayerId"}, {"supplierName", "supplierName"},
        {"customerTaxNumber", "customerVatData/customerTaxNumber/taxpayerId"}, {"customerName", "customerName"},
        {"paymentMethod", "paymentMethod"}, {"paymentDate", "paymentDate"}, {"invoiceAppearance", "invoiceAppearance"},
        {"invoiceDeliveryDate", "invoiceDeliveryDate"}, {"currency", "currencyCode"},
        {"invoiceNetAmount", "summaryNormal/invoiceNetAmount"}, {"invoiceNetAmountHUF", "summaryNormal/invoiceNetAmountHUF"},
        {"invoiceVatAmount", "summaryNormal/invoiceVatAmount"}, {"invoiceVatAmountHUF", "summaryNormal/invoiceVatAmountHUF"},
        {"originalInvoiceNumber", "invoiceReference/originalInvoiceNumber"}, {"modificationIndex", "invoiceReference/modificationIndex"},
        {"completenessIndicator", "completenessIndicator"}}
    ReadOnly DigestKeys As String() = {"invoiceNumber", "invoiceOperation", "invoiceCategory", "invoiceIssueDate", "supplierTaxNumber",
        "supplierName", "customerTaxNumber", "customerName", "paymentMethod", "paymentDate", "invoiceAppearance", "source",
        "invoiceDeliveryDate", "currency", "invoiceNetAmount", "invoiceNetAmountHUF", "invoiceVatAmount", "invoiceVatAmountHUF",
        "transactionId", "index", "originalInvoiceNumber", "modificationIndex", "insDate", "completenessIndicator"}
    Dim Users, Taxpayers As XElement
    ReadOnly UsedIds As New HashSet(Of String)
    ReadOnly Tokens As New Dictionary(Of String, Token)
    ReadOnly Trans As New List(Of Trx)
    ReadOnly Invoices As New List(Of Dictionary(Of String, String))

    Class NavError : Inherits Exception
        Public Code As String
        Sub New(code As String, msg As String)
            MyBase.New(msg) : Me.Code = code
        End Sub
    End Class
    Class Token
        Public Login As String, Expires As Date, Used As Boolean
    End Class
    Class Trx
        Public Id, Login, TaxNumber As String, InsDate As Date, Annul, Compressed As Boolean, Ops As New List(Of TrxOp)
    End Class
    Class TrxOp
        Public Index As Integer, Word, Data, Status, Problem As String
    End Class

    Sub Main(args As String())
        Dim port = If(args.Length > 0, args(0), "8089")
        Dim dir = If(args.Length > 1, args(1), Nothing)
        If dir Is Nothing Then ' look upward from the dll for users.xml, else the current directory
            Dim d = New DirectoryInfo(AppContext.BaseDirectory)
            While d IsNot Nothing AndAlso Not File.Exists(Path.Combine(d.FullName, "users.xml")) : d = d.Parent : End While
            dir = If(d?.FullName, Directory.GetCurrentDirectory())
        End If
        Users = XElement.Load(Path.Combine(dir, "users.xml"))
        Taxpayers = XElement.Load(Path.Combine(dir, "taxpayers.xml"))
        ' Listens over plain HTTP on the loopback address only, whereas the real service is
        ' reached over HTTPS.
        Dim prefix = $"http://127.0.0.1:{port}/invoiceService/v3/"
        Dim listener As New HttpListener()
        listener.Prefixes.Add(prefix)
        listener.Start()
        Console.WriteLine("NavServer listening on " & prefix)
        Do
            Dim ctx = listener.GetContext()
            Try
                Serve(ctx)
            Catch
                ctx.Response.Abort()
            End Try
        Loop
    End Sub

    Sub Serve(ctx As HttpListenerContext)
        Dim rid As String = Nothing, sw As XElement = Nothing, status = 200, res As XElement
        Try
            Dim op = ctx.Request.Url.AbsolutePath.Substring(19).TrimEnd("/"c)
            Dim req As XElement
            Try
                req = XDocument.Load(ctx.Request.InputStream).Root
            Catch ex As Xml.XmlException
                Throw New NavError("INVALID_REQUEST", "Malformed XML: " & ex.Message)
            End Try
            rid = req.Element(C + "header")?.Element(C + "requestId")?.Value
            sw = req.Element(A + "software")
            If ctx.Request.HttpMethod <> "POST" OrElse Not Ops.Contains(op) OrElse req.Name <> A + (Cap(op) & "Request") Then
                Throw New NavError("INVALID_REQUEST", $"Expected POST of {{{A}}}{If(Ops.Contains(op), Cap(op) & "Request", "<known operation>")}")
            End If
            Dim user = CheckUser(req, op, rid)
            res = Answer(Cap(op), rid, sw, Nothing, Nothing, Body(op, req, user))
        Catch ex As NavError
            status = 400 : res = ErrorAnswer(rid, sw, ex.Code, ex.Message)
        Catch ex As Exception
            status = 500 : res = ErrorAnswer(rid, sw, "OPERATION_FAILED", ex.Message)
        End Try
        Dim bytes = Encoding.UTF8.GetBytes("<?xml version=""1.0"" encoding=""UTF-8""?>" & vbLf & res.ToString(SaveOptions.DisableFormatting))
        ctx.Response.StatusCode = status
        ctx.Response.ContentType = "application/xml; charset=utf-8"
        ctx.Response.ContentLength64 = bytes.Length
        ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
        ctx.Response.Close()
    End Sub

    Function CheckUser(req As XElement, op As String, rid As String) As XElement
        Dim u = req.Element(C + "user")
        Dim login = u?.Element(C + "login")?.Value
        Dim usr = Users.Elements("user").FirstOrDefault(Function(x) x.@login = login)
        If usr Is Nothing OrElse u.Element(C + "passwordHash")?.Value <> Convert.ToHexString(SHA512.HashData(Encoding.UTF8.GetBytes(usr.@password))) OrElse
                u.Element(C + "taxNumber")?.Value <> usr.@taxNumber Then
            Throw New NavError("INVALID_SECURITY_USER", "Unknown login, wrong password hash or tax number")
        End If
        If String.IsNullOrEmpty(rid) Then Throw New NavError("INVALID_REQUEST", "Missing requestId")
        Dim s = rid & Dt(req.Element(C + "header").Element(C + "timestamp")?.Value).ToString("yyyyMMddHHmmss", CultureInfo.InvariantCulture) & usr.@signKey
        For Each it In OpItems(req, op)
            s &= Sha3(it(1) & it(2))
        Next
        If Not String.Equals(Sha3(s), u.Element(C + "requestSignature")?.Value, StringComparison.OrdinalIgnoreCase) Then
            Throw New NavError("INVALID_REQUEST_SIGNATURE", "Request signature does not match")
        End If
        If Not UsedIds.Add(rid) Then Throw New NavError("REQUEST_ID_NOT_UNIQUE", "requestId already used: " & rid)
        Return usr
    End Function

    ' Operations of a manage request as {index, word, data, electronicInvoiceHash}, in index order.
    Function OpItems(req As XElement, op As String) As List(Of String())
        Dim n = If(op = "manageInvoice", {"invoiceOperations", "invoiceOperation", "invoiceData"},
                If(op = "manageAnnulment", {"annulmentOperations", "annulmentOperation", "invoiceAnnulment"}, Nothing))
        If n Is Nothing Then Return New List(Of String())
        Return If(req.Element(A + n(0))?.Elements(A + n(1)).Select(Function(x) {x.Element(A + "index")?.Value, x.Element(A + n(1))?.Value,
            x.Element(A + n(2))?.Value, x.Element(A + "electronicInvoiceHash")?.Value}).OrderBy(Function(a) Val(a(0))).ToList(), New List(Of String()))
    End Function

    Function Body(op As String, req As XElement, usr As XElement) As Object()
        Dim tax As String = usr.@taxNumber
        Select Case op
            Case "tokenExchange"
                Dim tok = Guid.NewGuid().ToString("N") & RandId(8), now = Now0()
                Tokens(tok) = New Token With {.Login = usr.@login, .Expires = now.AddMinutes(5)}
                Dim enc As Byte()
                Using k = Aes.Create()
                    k.Key = Encoding.UTF8.GetBytes(usr.@exchangeKey)
                    enc = k.EncryptEcb(Encoding.UTF8.GetBytes(tok), PaddingMode.PKCS7)
                End Using
                Return {X("encodedExchangeToken", Convert.ToBase64String(enc)), X("tokenValidityFrom", Ts(now)), X("tokenValidityTo", Ts(now.AddMinutes(5)))}

            Case "manageInvoice", "manageAnnulment"
                Dim annul = op = "manageAnnulment", t As Token = Nothing, tokText = req.Element(A + "exchangeToken")?.Value
                If tokText Is Nothing OrElse Not Tokens.TryGetValue(tokText, t) OrElse t.Used OrElse t.Login <> usr.@login OrElse t.Expires < Date.UtcNow Then
                    Throw New NavError("INVALID_EXCHANGE_TOKEN", "Exchange token unknown, expired, used or not yours")
                End If
                t.Used = True
                Dim items = OpItems(req, op)
                If items.Count = 0 OrElse items.Count > 100 Then Throw New NavError("INVALID_REQUEST", $"1 to 100 operations expected, got {items.Count}")
                Dim tr As New Trx With {.Id = NewTrxId(), .Login = usr.@login, .TaxNumber = tax, .InsDate = Now0(), .Annul = annul,
                    .Compressed = Not annul AndAlso IsTrue(req.Element(A + "invoiceOperations").Element(A + "compressedContent")?.Value)}
                For Each it In items
                    ' Each operation is marked DONE as soon as the request arrives, and its
                    ' invoice is stored at once. The real service processes asynchronously, so its
                    ' status queries can first return RECEIVED or PROCESSING.
                    Dim o As New TrxOp With {.Index = CInt(Val(it(0))), .Word = it(1), .Data = it(2), .Status = "DONE"}
                    tr.Ops.Add(o)
                    Dim doc As XElement = Nothing
                    Try
                        Dim bytes = Convert.FromBase64String(it(2))
                        If tr.Compressed Then bytes = Gunzip(bytes)
                        doc = XDocument.Load(New MemoryStream(bytes)).Root
                    Catch ex As Exception
                        o.Problem = "Data is not base64 of a well-formed XML document: " & ex.Message
                    End Try
                    ' Only the operation word, the root element and one required field are checked
                    ' here. The real service validates the data against the schemas and business
                    ' rules and returns business validation messages.
                    If o.Problem IsNot Nothing Then
                    ElseIf annul Then
                        If it(1) <> "ANNUL" Then
                            o.Problem = "annulmentOperation must be ANNUL"
                        ElseIf doc.Name <> N + "InvoiceAnnulment" Then
                            o.Problem = $"Root element must be InvoiceAnnulment in {N}, found {doc.Name}"
                        ElseIf F(doc, "annulmentReference") = "" Then
                            o.Problem = "annulmentReference is missing"
                        End If
                    ElseIf Not {"CREATE", "MODIFY", "STORNO"}.Contains(it(1)) Then
                        o.Problem = "invoiceOperation must be CREATE, MODIFY or STORNO"
                    ElseIf doc.Name <> D + "InvoiceData" Then
                        o.Problem = $"Root element must be InvoiceData in {D}, found {doc.Name}"
                    ElseIf F(doc, "invoiceNumber") = "" Then
                        o.Problem = "invoiceNumber is missing or empty"
                    End If
                    If o.Problem IsNot Nothing Then
                        o.Status = "ABORTED"
                    ElseIf Not annul Then
                        Dim inv = Paths.ToDictionary(Function(p) p.Key, Function(p) F(doc, p.Value.Split("/"c)))
                        inv("invoiceOperation") = o.Word : inv("source") = "MGM" : inv("transactionId") = tr.Id
                        inv("index") = CStr(o.Index) : inv("insDate") = Ts(tr.InsDate) : inv("insCusUser") = tr.Login
                        inv("invoiceData") = o.Data : inv("compressed") = If(tr.Compressed, "true", "false") : inv("electronicInvoiceHash") = it(3)
                        Invoices.Add(inv)
                    End If
                Next
                Trans.Add(tr)
                Return {X("transactionId", tr.Id)}

            Case "queryTransactionStatus"
                Dim id = req.Element(A + "transactionId")?.Value
                Dim tr = Trans.FirstOrDefault(Function(z) z.Id = id AndAlso z.TaxNumber = tax)
                If tr Is Nothing Then Return New Object() {}
                Dim orig = IsTrue(req.Element(A + "returnOriginalRequest")?.Value)
                Return {X("processingResults", tr.Ops.Select(Function(o) X("processingResult", X("index", o.Index), X("invoiceStatus", o.Status),
                    If(o.Problem Is Nothing, Nothing, Tvm("SCHEMA_VIOLATION", o.Problem)), X("compressedContentIndicator", tr.Compressed),
                    If(orig, X("originalRequest", o.Data), Nothing))), X("originalRequestVersion", "3.0"))}

            Case "queryTransactionList"
                Dim r = req.Element(A + "insDate")
                Dim from = Dt(r?.Element(A + "dateTimeFrom")?.Value), till = Dt(r?.Element(A + "dateTimeTo")?.Value)
                Dim found = Trans.Where(Function(z) z.TaxNumber = tax AndAlso z.InsDate >= from AndAlso z.InsDate <= till).OrderBy(Function(z) z.InsDate).ToList()
                ' Every listed transaction shows FINISHED, since nothing here stays in progress.
                Return {X("transactionListResult", Paged(found, PageOf(req), Function(z) X("transaction", X("transactionId", z.Id),
                    X("requestStatus", "FINISHED"), X("technicalAnnulment", z.Annul), X("originalRequestVersion", "3.0"), X("itemCount", z.Ops.Count),
                    X("insDate", Ts(z.InsDate)), X("insCusUser", z.Login), X("source", "MGM"))))}

            Case "queryInvoiceCheck", "queryInvoiceData"
                Dim q = req.Element(A + "invoiceNumberQuery"), num = q?.Element(A + "invoiceNumber")?.Value
                Dim dir = Direction(q), sup = q.Element(A + "supplierTaxNumber")?.Value
                Dim hit = Invoices.LastOrDefault(Function(i) i("invoiceNumber") = num AndAlso Matches(i, dir, tax, sup))
                If op = "queryInvoiceCheck" Then Return {X("invoiceCheckResult", hit IsNot Nothing)}
                If hit Is Nothing Then Return New Object() {}
                Return {X("invoiceDataResult", X("invoiceData", hit("invoiceData")), X("auditData", X("insdate", hit("insDate")),
                    X("insCusUser", hit("insCusUser")), X("source", "MGM"), X("transactionId", hit("transactionId")), X("index", hit("index")),
                    X("originalRequestVersion", "3.0")), X("compressedContentIndicator", hit("compressed")),
                    If(String.IsNullOrEmpty(hit("electronicInvoiceHash")), Nothing,
                        X("electronicInvoiceHash", New XAttribute("cryptoType", "SHA3-512"), hit("electronicInvoiceHash"))))}

            Case "queryInvoiceDigest"
                Dim dir = Direction(req), p = req.Element(A + "invoiceQueryParams")
                Dim m = p?.Element(A + "mandatoryQueryParams"), ad = p?.Element(A + "additionalQueryParams")
                If m Is Nothing OrElse Not m.HasElements Then Throw New NavError("INVALID_REQUEST", "mandatoryQueryParams is missing")
                Dim partner = If(dir = "OUTBOUND", "customer", "supplier")
                Dim found = Invoices.Where(Function(i) Matches(i, dir, tax, Nothing) AndAlso DigestFilter(i, m, ad, partner)).ToList()
                Return {X("invoiceDigestResult", Paged(found, PageOf(req), Function(i) X("invoiceDigest", DigestKeys.Select(Function(k) Opt(k, i(k))))))}

            Case "queryInvoiceChainDigest"
                Dim q = req.Element(A + "invoiceChainQuery"), num = q?.Element(A + "invoiceNumber")?.Value
                Dim dir = Direction(q), sup = q.Element(A + "taxNumber")?.Value
                Dim mine = Invoices.Where(Function(i) Matches(i, dir, tax, sup)).ToList()
                Dim chain = mine.Where(Function(i) i("invoiceNumber") = num).TakeLast(1).Concat(
                    mine.Where(Function(i) i("invoiceOperation") <> "CREATE" AndAlso i("originalInvoiceNumber") = num AndAlso i("invoiceNumber") <> num)).ToList()
                Return {X("invoiceChainDigestResult", Paged(chain, PageOf(req), Function(i) X("invoiceChainElement",
                    X("invoiceChainDigest", X("invoiceNumber", i("invoiceNumber")), X("invoiceOperation", i("invoiceOperation")),
                        X("supplierTaxNumber", i("supplierTaxNumber")), Opt("customerTaxNumber", i("customerTaxNumber")),
                        X("insDate", i("insDate")), X("originalRequestVersion", "3.0")),
                    If(i("invoiceOperation") = "CREATE", Nothing, X("invoiceReferenceData", X("originalInvoiceNumber", i("originalInvoiceNumber")),
                        Opt("modificationIndex", i("modificationIndex")))))))}

            Case Else ' queryTaxpayer
                Dim n = req.Element(A + "taxNumber")?.Value
                If n Is Nothing OrElse Not Regex.IsMatch(n, "^[0-9]{8}$") Then Throw New NavError("INVALID_REQUEST", "taxNumber must be 8 digits")
                Dim tp = Taxpayers.Elements("taxpayer").FirstOrDefault(Function(z) z.@taxNumber = n)
                Dim res As New List(Of Object) From {X("infoDate", Ts(Now0())), X("taxpayerValidity", tp IsNot Nothing AndAlso tp.@validity = "true")}
                If tp IsNot Nothing Then
                    res.Add(X("taxpayerData", X("taxpayerName", tp.@name), Opt("taxpayerShortName", tp.@shortName),
                        X("taxNumberDetail", Opt("taxpayerId", n, B), Opt("vatCode", tp.@vatCode, B), Opt("countyCode", tp.@countyCode, B)),
                        Opt("incorporation", tp.@incorporation),
                        If(tp.Elements("address").Any(), X("taxpayerAddressList", tp.Elements("address").Select(Function(a) X("taxpayerAddressItem",
                            X("taxpayerAddressType", a.@type), X("taxpayerAddress", {"countryCode", "postalCode", "city", "additionalAddressDetail"}.Select(
                                Function(k) Opt(k, a.Attribute(k)?.Value, B)))))), Nothing)))
                End If
                Return res.ToArray()
        End Select
    End Function

    Function DigestFilter(i As Dictionary(Of String, String), m As XElement, ad As XElement, partner As String) As Boolean
        Dim iss = m.Element(A + "invoiceIssueDate"), ins = m.Element(A + "insDate"), orig = m.Element(A + "originalInvoiceNumber")?.Value
        If iss IsNot Nothing AndAlso (String.CompareOrdinal(i("invoiceIssueDate"), iss.Element(A + "dateFrom")?.Value) < 0 OrElse
            String.CompareOrdinal(i("invoiceIssueDate"), If(iss.Element(A + "dateTo")?.Value, "9")) > 0) Then Return False
        If ins IsNot Nothing AndAlso (Dt(i("insDate")) < Dt(ins.Element(A + "dateTimeFrom")?.Value) OrElse Dt(i("insDate")) > Dt(ins.Element(A + "dateTimeTo")?.Value)) Then Return False
        If orig IsNot Nothing AndAlso i("originalInvoiceNumber") <> orig Then Return False
        For Each e In If(ad?.Elements(), Enumerable.Empty(Of XElement)())
            Dim key = e.Name.LocalName
            If key = "name" Then
                If Not i(partner & "Name").StartsWith(e.Value, StringComparison.OrdinalIgnoreCase) Then Return False
            Else
                If key = "taxNumber" Then key = partner & "TaxNumber"
                If i.ContainsKey(key) AndAlso i(key) <> e.Value Then Return False
            End If
        Next
        Return True
    End Function

    ' OUTBOUND: the caller is the supplier; INBOUND: the caller is the customer (and the supplier is sup when given).
    Function Matches(i As Dictionary(Of String, String), dir As String, tax As String, sup As String) As Boolean
        If dir = "OUTBOUND" Then Return i("supplierTaxNumber") = tax
        Return i("customerTaxNumber") = tax AndAlso (String.IsNullOrEmpty(sup) OrElse i("supplierTaxNumber") = sup)
    End Function

    Function Direction(e As XElement) As String
        Dim d = e?.Element(A + "invoiceDirection")?.Value
        If d <> "OUTBOUND" AndAlso d <> "INBOUND" Then Throw New NavError("INVALID_REQUEST", "invoiceDirection must be OUTBOUND or INBOUND")
        Return d
    End Function

    Function PageOf(req As XElement) As Integer
        Dim p As Integer
        If Not Integer.TryParse(req.Element(A + "page")?.Value, p) OrElse p < 1 Then Throw New NavError("INVALID_REQUEST", "page must be a positive integer")
        Return p
    End Function

    Function Paged(Of T)(items As List(Of T), page As Integer, make As Func(Of T, XElement)) As Object()
        Return {X("currentPage", page), X("availablePage", (items.Count + 9) \ 10), items.Skip((page - 1) * 10).Take(10).Select(make).ToArray()}
    End Function

    Function Answer(name As String, rid As String, sw As XElement, code As String, msg As String, body As Object()) As XElement
        Return New XElement(A + (name & "Response"), New XAttribute("xmlns", A.NamespaceName),
            New XAttribute(XNamespace.Xmlns + "common", C.NamespaceName), New XAttribute(XNamespace.Xmlns + "base", B.NamespaceName),
            New XElement(C + "header", New XElement(C + "requestId", If(rid, "ERR" & RandId(12))), New XElement(C + "timestamp", Ts(Now0())),
                New XElement(C + "requestVersion", "3.0"), New XElement(C + "headerVersion", "1.0")),
            New XElement(C + "result", New XElement(C + "funcCode", If(code Is Nothing, "OK", "ERROR")),
                If(code Is Nothing, Nothing, {New XElement(C + "errorCode", code), New XElement(C + "message", msg)})),
            If(sw Is Nothing, Nothing, New XElement(sw)), body)
    End Function

    Function ErrorAnswer(rid As String, sw As XElement, code As String, msg As String) As XElement
        Return Answer("GeneralError", rid, sw, code, msg, {If(code = "INVALID_REQUEST", Tvm("SCHEMA_VIOLATION", msg), Nothing)})
    End Function

    Function Tvm(code As String, msg As String) As XElement
        Return X("technicalValidationMessages", X("validationResultCode", "ERROR"), X("validationErrorCode", code), X("message", msg))
    End Function

    Function X(name As String, ParamArray content() As Object) As XElement
        Return New XElement(A + name, content)
    End Function

    Function Opt(name As String, value As String, Optional ns As XNamespace = Nothing) As XElement
        Return If(String.IsNullOrEmpty(value), Nothing, New XElement(If(ns, A) + name, value))
    End Function

    ' Text of the element reached by following local names (first descendant at each step); "" when missing.
    Function F(e As XElement, ParamArray path() As String) As String
        For Each p In path
            e = e?.Descendants().FirstOrDefault(Function(z) z.Name.LocalName = p)
        Next
        Return If(e?.Value, "").Trim()
    End Function

    Function Gunzip(data As Byte()) As Byte()
        Using g As New GZipStream(New MemoryStream(data), CompressionMode.Decompress), m As New MemoryStream()
            g.CopyTo(m)
            Return m.ToArray()
        End Using
    End Function

    Function NewTrxId() As String
        Dim id As String
        Do : id = RandId(12) : Loop While Trans.Any(Function(z) z.Id = id)
        Return id
    End Function

    Function RandId(n As Integer) As String
        Return RandomNumberGenerator.GetString("ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789", n)
    End Function

    Function Sha3(s As String) As String
        Return Convert.ToHexString(SHA3_512.HashData(Encoding.UTF8.GetBytes(s)))
    End Function

    Function IsTrue(s As String) As Boolean
        Return s = "true" OrElse s = "1"
    End Function

    Function Cap(s As String) As String
        Return Char.ToUpperInvariant(s(0)) & s.Substring(1)
    End Function

    Function Now0() As Date ' UTC now, cut to milliseconds
        Dim d = Date.UtcNow
        Return d.AddTicks(-(d.Ticks Mod TimeSpan.TicksPerMillisecond))
    End Function

    Function Ts(d As Date) As String
        Return d.ToString("yyyy-MM-dd'T'HH:mm:ss.fff'Z'", CultureInfo.InvariantCulture)
    End Function

    Function Dt(s As String) As Date
        Dim d As Date
        If Date.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal, d) Then Return d
        Throw New NavError("INVALID_REQUEST", "Bad date-time: " & s)
    End Function
End Module
