''' <summary>
''' Számlaadatok kivonatos lekérdezése paraméter fájl alapján
''' </summary>
Public Class SzlaQueryInvoiceDigestrequest
    Inherits SzlaRequest

    Public page As Integer
    Public invoiceDirection As InvoiceDirectionType
    Public invoiceQueryParams As New InvoiceQueryParamsType
    Public currentPage As Integer
    Public availablePage As Integer
    ''' <summary>A válasz: a számlák kivonata</summary>
    Public DigestResult As InvoiceDigestResultType
    Private params As New List(Of String())

    Protected Overrides ReadOnly Property Operation As String = "queryInvoiceDigest"

    ''' <summary>
    ''' A PARAMS.TXT beolvasása: soronként egy invoiceQueryParams alatti útvonal=érték
    ''' </summary>
    Public Sub AddParamFromFile(ByVal paramFile As String)
        params.AddRange(Utils.ReadParams(paramFile))
    End Sub

    ''' <summary>
    ''' A beolvasott paraméterek beállítása
    ''' </summary>
    Public Sub SetParams()
        For Each p As String() In params
            Utils.SetPropertyEx(invoiceQueryParams, p(0), p(1), True)
        Next
    End Sub

    Protected Overrides Function Body() As IEnumerable(Of XElement)
        Return {Utils.ToXml("page", page), Utils.ToXml("invoiceDirection", invoiceDirection), Utils.ToXml("invoiceQueryParams", invoiceQueryParams)}
    End Function

    Protected Overrides Sub ReadResponse(ByVal answer As XElement)
        DigestResult = Utils.FromXml(GetType(InvoiceDigestResultType), answer.Element(Api + "invoiceDigestResult"))
        currentPage = DigestResult.currentPage
        availablePage = DigestResult.availablePage
    End Sub

    Public Function getDigestListArray() As InvoiceDigestType()
        Return DigestResult.invoiceDigest
    End Function

    ''' <summary>
    ''' A kivonatok tagolt szövegként: fejléc és számlánként egy sor
    ''' </summary>
    Public Function getDigestListDelimited(ByVal header As Boolean, ByVal separator As String) As String
        Return Utils.Delimited(DigestResult.invoiceDigest, GetType(InvoiceDigestType), header, separator)
    End Function
End Class
