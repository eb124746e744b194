''' <summary>
''' Beküldött számla feldolgozási eredményének lekérdezése tranzakció azonosító alapján
''' </summary>
Public Class SzlaQueryTransactionStatus
    Inherits SzlaRequest

    ''' <summary>
    ''' A feldolgozási eredmény egy sora: validációs üzenetenként egy
    ''' </summary>
    Public Class StatusResultType
        ''' <summary>
        ''' One row per validation message, repeating the processing result's index, invoice number
        ''' and status.
        ''' </summary>
        Public index As Integer
        Public invoiceNumber As String
        Public invoiceStatus As InvoiceStatusType
        Public message As String
        Public messageType As String
        Public validationErrorCode As String
        Public validationResult As String
    End Class

    Public transactionId As String
    ''' <summary>Az eredeti kérés visszakérése</summary>
    Public returnOriginalRequest As Boolean
    ''' <summary>
    ''' Only when this is True does Body send returnOriginalRequest; otherwise the element is left
    ''' out.
    ''' </summary>
    Public returnOriginalRequestSpecified As Boolean
    ''' <summary>A válasz: eredmény és feldolgozási eredmények</summary>
    Public InvoiceStatus As TransactionStatusResponseType
    ''' <summary>
    ''' The raw response element, kept for GetProcessingresultsXml.
    ''' </summary>
    Private answer As XElement

    Protected Overrides ReadOnly Property Operation As String = "queryTransactionStatus"

    Public Sub SetTransactionID(ByVal id As String)
        transactionId = id
    End Sub

    Protected Overrides Function Body() As IEnumerable(Of XElement)
        Dim b As New List(Of XElement) From {Utils.ToXml("transactionId", transactionId)}
        If returnOriginalRequestSpecified Then b.Add(Utils.ToXml("returnOriginalRequest", returnOriginalRequest))
        Return b
    End Function

    Protected Overrides Sub ReadResponse(ByVal answer As XElement)
        Me.answer = answer
        ' The whole answer is deserialized, unlike the digest queries, which pick a single child
        ' element.
        InvoiceStatus = Utils.FromXml(GetType(TransactionStatusResponseType), answer)
    End Sub

    ''' <summary>
    ''' A feldolgozási eredmények soronként: validációs üzenetenként egy, üzenet nélkül egy üres üzenetű
    ''' </summary>
    Public Function getProcessingResultArray() As StatusResultType()
        Dim rows As New List(Of StatusResultType)
        For Each pr As ProcessingResultType In InvoiceStatus.processingResults
            Dim szamlaszam As String = Nothing
            ' A nem jól formált eredeti dokumentumnak nincs számlaszáma
            Try
                ' The original request is unpacked when compressed, and the first invoiceNumber or
                ' annulmentReference element, whatever its namespace, names the invoice; a parse
                ' failure or missing request leaves it Nothing.
                szamlaszam = XElement.Parse(Utils.DecodeData(pr.originalRequest, pr.compressedContentIndicator)).Descendants().FirstOrDefault(Function(e) e.Name.LocalName = "invoiceNumber" OrElse e.Name.LocalName = "annulmentReference")?.Value
            Catch ex As Exception
            End Try
            ' Rows before this result; if neither message list adds one, a single row with empty
            ' messageType and message fields is added, so every processing result shows up. For
            ' example, two technical and one business message give three rows, and none gives one.
            Dim n As Integer = rows.Count
            AddRows(rows, pr, szamlaszam, "technical", pr.technicalValidationMessages)
            AddRows(rows, pr, szamlaszam, "business", pr.businessValidationMessages)
            If rows.Count = n Then AddRows(rows, pr, szamlaszam, "", {New ValidationMessageType})
        Next
        Return rows.ToArray
    End Function

    Private Shared Sub AddRows(ByVal rows As List(Of StatusResultType), ByVal pr As ProcessingResultType, ByVal szamlaszam As String, ByVal messageType As String, ByVal messages() As ValidationMessageType)
        ' A result may carry no list of a kind; Nothing adds no rows.
        If messages Is Nothing Then Exit Sub
        For Each v As ValidationMessageType In messages
            rows.Add(New StatusResultType With {.index = pr.index, .invoiceNumber = szamlaszam, .invoiceStatus = pr.invoiceStatus,
                     .message = v.message, .messageType = messageType, .validationErrorCode = v.validationErrorCode, .validationResult = v.validationResultCode})
        Next
    End Sub

    ''' <summary>
    ''' A feldolgozási eredmények XML-ként
    ''' </summary>
    Public Function GetProcessingresultsXml() As String
        ' Returns the processingResults element as XML text, with its namespace declarations,
        ' rather than the deserialized objects.
        Return answer.Element(Api + "processingResults").ToString
    End Function
End Class
