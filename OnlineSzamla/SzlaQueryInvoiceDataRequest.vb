''' <summary>
''' Számlaadatok teljes adattartalmú lekérdezése számlaszám alapján
''' </summary>
Public Class SzlaQueryInvoiceDataRequest
    Inherits SzlaRequest

    Public invoiceNumberQuery As InvoiceNumberQueryType
    ''' <summary>A válasz: a számla adatai, ha van találat</summary>
    Public InvoiceData As QueryInvoiceDataResponseType

    Protected Overrides ReadOnly Property Operation As String = "queryInvoiceData"

    ''' <summary>
    ''' A lekérdezés előkészítése
    ''' </summary>
    Public Sub SetQuery()
        invoiceNumberQuery = New InvoiceNumberQueryType
    End Sub

    ''' <summary>
    ''' A számlaszám helyén megadott PARAMS.TXT soraival (útvonal=érték) a lekérdezés kitöltése
    ''' </summary>
    Protected Overrides Function Body() As IEnumerable(Of XElement)
        If invoiceNumberQuery.invoiceNumber.ToUpper.Contains("PARAMS.TXT") Then
            For Each p As String() In Utils.ReadParams(invoiceNumberQuery.invoiceNumber)
                Utils.SetPropertyEx(invoiceNumberQuery, p(0), p(1), True)
            Next
        End If
        Return {Utils.ToXml("invoiceNumberQuery", invoiceNumberQuery)}
    End Function

    Protected Overrides Sub ReadResponse(ByVal answer As XElement)
        InvoiceData = Utils.FromXml(GetType(QueryInvoiceDataResponseType), answer)
    End Sub

    ''' <summary>
    ''' A számla XML (tömörített tartalom esetén kicsomagolva)
    ''' </summary>
    Public ReadOnly Property invoiceXML As String
        Get
            Return Utils.DecodeData(InvoiceData.invoiceDataResult.invoiceData, InvoiceData.invoiceDataResult.compressedContentIndicator)
        End Get
    End Property

    ''' <summary>
    ''' Az eredmény tagolt szövegként: számlaszám, audit adatok, tömörítés, hash
    ''' </summary>
    Public Function getInvoiceResultDelimited(ByVal header As Boolean, ByVal separator As String) As String
        Dim r As InvoiceDataResultType = InvoiceData.invoiceDataResult
        Dim names As New List(Of String) From {"invoiceNumber"}
        Dim values As New List(Of String) From {invoiceNumberQuery.invoiceNumber}
        Utils.Flatten(GetType(AuditDataType), r.auditData, names, values)
        names.AddRange({"compressedContentIndicator", "electronicInvoiceHash"})
        values.AddRange({Utils.Wire(r.compressedContentIndicator), r.electronicInvoiceHash})
        Return If(header, String.Join(separator, names) & vbNewLine, "") & String.Join(separator, values)
    End Function
End Class
