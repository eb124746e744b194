''' <summary>
''' Belföldi adószám ellenőrzése
''' </summary>
Public Class SzlaQueryTaxpayer
    Inherits SzlaRequest

    ''' <summary>A lekérdezett adószám (8 számjegy)</summary>
    Public taxNumber As String
    ''' <summary>Érvényes adózó</summary>
    Public isValidTaxpayer As Boolean
    ''' <summary>
    ''' Kept from ReadResponse so getTaxPayerDatasDelimited can read the taxpayer fields later.
    ''' </summary>
    Private answer As XElement

    Protected Overrides ReadOnly Property Operation As String = "queryTaxpayer"

    ''' <summary>
    ''' Az adószám első 8 jegye
    ''' </summary>
    Public Sub SetTaxNumber(ByVal adoszam As String)
        ' For example 12345678-2-42 becomes 12345678; a shorter string is kept whole.
        taxNumber = Left(adoszam, 8)
    End Sub

    Protected Overrides Function Body() As IEnumerable(Of XElement)
        Return {New XElement(Api + "taxNumber", taxNumber)}
    End Function

    Protected Overrides Sub ReadResponse(ByVal answer As XElement)
        Me.answer = answer
        isValidTaxpayer = XmlConvert.ToBoolean(answer.Element(Api + "taxpayerValidity").Value)
    End Sub

    ''' <summary>
    ''' Az adózó adatai tagolt szövegként: fejléc és egy sor
    ''' </summary>
    Public Function getTaxPayerDatasDelimited(ByVal header As Boolean, ByVal separator As String) As String
        Dim names() As String = {"taxpayerValidity", "taxpayerName", "taxpayerShortName", "taxpayerId", "vatCode", "countyCode", "incorporation", "taxpayerAddressType", "countryCode", "postalCode", "city", "additionalAddressDetail"}
        Dim sb As New StringBuilder
        ' AppendLine puts a line break after both the header and the data row.
        If header Then sb.AppendLine(String.Join(separator, names))
        ' Each column takes the first descendant with that local name anywhere in the answer,
        ' ignoring namespace; a missing one gives an empty value, so the row always has as many
        ' columns as the header, twelve.
        sb.AppendLine(String.Join(separator, names.Select(Function(n) If(answer.Descendants().FirstOrDefault(Function(e) e.Name.LocalName = n)?.Value, ""))))
        Return sb.ToString
    End Function
End Class
