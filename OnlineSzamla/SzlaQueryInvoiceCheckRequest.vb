''' <summary>
''' Sikeres adatszolgáltatás ellenőrzése számlaszám alapján
''' </summary>
Public Class SzlaQueryInvoiceCheckRequest
    Inherits SzlaRequest

    Public invoiceNumberQuery As InvoiceNumberQueryType
    ''' <summary>A számla megtalálható</summary>
    Public isFoundInvoice As Boolean

    Protected Overrides ReadOnly Property Operation As String = "queryInvoiceCheck"

    Protected Overrides Function Body() As IEnumerable(Of XElement)
        ' The query object is serialized whole under the invoiceNumberQuery name.
        Return {Utils.ToXml("invoiceNumberQuery", invoiceNumberQuery)}
    End Function

    Protected Overrides Sub ReadResponse(ByVal answer As XElement)
        ' A missing invoiceCheckResult element throws here; Send catches it, so errorresponse gets
        ' the message and response stays Nothing.
        isFoundInvoice = XmlConvert.ToBoolean(answer.Element(Api + "invoiceCheckResult").Value)
    End Sub
End Class
