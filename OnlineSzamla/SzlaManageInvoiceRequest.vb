''' <summary>
''' Számlaadat-szolgáltatás beküldése (CREATE, MODIFY, STORNO)
''' </summary>
Public Class SzlaManageInvoiceRequest
    Inherits SzlaManageRequest

    ''' <summary>completenessIndicator: a hash a base64 számlaadatból képződik</summary>
    Public ci As Boolean
    ''' <summary>A megadott electronicInvoiceHash</summary>
    Public ehash As String
    ''' <summary>Tömörített tartalom</summary>
    Public compressedContent As Boolean

    ''' <summary>
    ''' Appended by the base class to the service URL and turned into the root element name
    ''' ManageInvoiceRequest.
    ''' </summary>
    Protected Overrides ReadOnly Property Operation As String = "manageInvoice"

    ''' <summary>
    ''' Egy számla XML hozzáadása
    ''' </summary>
    Public Sub AddSzamlaXmlfromFile(ByVal xmlFile As String, ByVal op As ManageInvoiceOperationType, ByVal gzip As Boolean)
        ' One flag covers the whole request, so the gzip value of the latest call applies to every
        ' operation written by Body.
        compressedContent = gzip
        AddOperation(xmlFile, op.ToString, gzip)
    End Sub

    ''' <summary>
    ''' A mappa összes XML fájljának hozzáadása név szerinti sorrendben
    ''' </summary>
    Public Sub AddSzamlaXmlfromDirectory(ByVal dir As String, ByVal op As ManageInvoiceOperationType, ByVal gzip As Boolean)
        ' Files are taken in ordinal name order, so B.xml comes before a.xml, and that order
        ' becomes the 1-based index in Body.
        For Each f As String In XmlFiles(dir)
            AddSzamlaXmlfromFile(f, op, gzip)
        Next
    End Sub

    Protected Overrides Function Body() As IEnumerable(Of XElement)
        Dim ops As New XElement(Api + "invoiceOperations", New XElement(Api + "compressedContent", Utils.Wire(compressedContent)))
        For i As Integer = 0 To operations.Count - 1
            Dim op As New XElement(Api + "invoiceOperation",
                New XElement(Api + "index", i + 1),
                New XElement(Api + "invoiceOperation", operations(i)(0)),
                New XElement(Api + "invoiceData", operations(i)(1)))
            ' A given ehash wins and is reused for every operation; otherwise, with ci set, the
            ' SHA3 hex of the base64 data is sent; otherwise no hash element is written.
            Dim hash As String = If(Not String.IsNullOrEmpty(ehash), ehash, If(ci, Utils.SHA3Hex(operations(i)(1)), Nothing))
            If hash IsNot Nothing Then op.Add(New XElement(Api + "electronicInvoiceHash", New XAttribute("cryptoType", "SHA3-512"), hash))
            ops.Add(op)
        Next
        ' The exchange token precedes the operations, after the header, user and software blocks
        ' that GenXML adds.
        Return {New XElement(Api + "exchangeToken", exchangeToken), ops}
    End Function
End Class
