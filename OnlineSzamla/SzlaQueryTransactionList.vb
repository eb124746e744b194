''' <summary>
''' Beküldött tranzakciók lekérdezése időintervallum alapján
''' </summary>
Public Class SzlaQueryTransactionList
    Inherits SzlaRequest

    Public page As Integer
    ''' <summary>A beküldés időintervalluma (UTC)</summary>
    Public insDate As DateTimeIntervalParamType
    Public currentPage As Integer
    Public availablePage As Integer
    ''' <summary>A válasz tranzakció listája</summary>
    Public TransactionList As TransactionListResultType

    Protected Overrides ReadOnly Property Operation As String = "queryTransactionList"

    Protected Overrides Function Body() As IEnumerable(Of XElement)
        Return {Utils.ToXml("page", page), Utils.ToXml("insDate", insDate)}
    End Function

    Protected Overrides Sub ReadResponse(ByVal answer As XElement)
        TransactionList = Utils.FromXml(GetType(TransactionListResultType), answer.Element(Api + "transactionListResult"))
        currentPage = TransactionList.currentPage
        availablePage = TransactionList.availablePage
    End Sub

    ''' <summary>
    ''' A tranzakciók tagolt szövegként: fejléc és tranzakciónként egy sor
    ''' </summary>
    Public Function getTransactionDelimited(ByVal header As Boolean, ByVal separator As String) As String
        Return Utils.Delimited(TransactionList.transaction, GetType(TransactionType), header, separator)
    End Function
End Class
