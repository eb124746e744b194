''' <summary>
''' Számlalánc kivonatos lekérdezése
''' </summary>
Public Class SzlaQueryInvoiceChainDigestRequest
    Inherits SzlaRequest

    Public page As Integer
    Public invoiceChainQuery As InvoiceChainQueryType
    Public currentPage As Integer
    Public availablePage As Integer
    ''' <summary>A válasz: a lánc elemei</summary>
    Public ChainDigest As InvoiceChainDigestResultType

    Protected Overrides ReadOnly Property Operation As String = "queryInvoiceChainDigest"

    Protected Overrides Function Body() As IEnumerable(Of XElement)
        ' page is sent before invoiceChainQuery; to walk a long chain, raise page and send again
        ' until currentPage reaches availablePage.
        Return {Utils.ToXml("page", page), Utils.ToXml("invoiceChainQuery", invoiceChainQuery)}
    End Function

    Protected Overrides Sub ReadResponse(ByVal answer As XElement)
        ' Only the invoiceChainDigestResult child is deserialized; the page counters are copied
        ' out so callers can loop without touching ChainDigest.
        ChainDigest = Utils.FromXml(GetType(InvoiceChainDigestResultType), answer.Element(Api + "invoiceChainDigestResult"))
        currentPage = ChainDigest.currentPage
        availablePage = ChainDigest.availablePage
    End Sub

    ''' <summary>
    ''' Returns the deserialized array itself; ChainDigest is set only by a successful Send, so call
    ''' this after one.
    ''' </summary>
    Public Function getChainListArray() As InvoiceChainElementType()
        Return ChainDigest.invoiceChainElement
    End Function

    ''' <summary>
    ''' A lánc elemei tagolt szövegként: fejléc és elemenként egy sor
    ''' </summary>
    Public Function getChainListDelimited(ByVal header As Boolean, ByVal separator As String) As String
        ' One row per chain element, built from the InvoiceChainElementType members.
        Return Utils.Delimited(ChainDigest.invoiceChainElement, GetType(InvoiceChainElementType), header, separator)
    End Function
End Class
