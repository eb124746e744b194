''' <summary>
''' Technikai érvénytelenítés beküldése (ANNUL)
''' </summary>
Public Class SzlaManageAnnulmentRequest
    Inherits SzlaManageRequest

    Protected Overrides ReadOnly Property Operation As String = "manageAnnulment"

    ''' <summary>
    ''' Egy érvénytelenítő XML hozzáadása
    ''' </summary>
    Public Sub AddSzamlaXmlfromFile(ByVal xmlFile As String)
        AddOperation(xmlFile, "ANNUL", False)
    End Sub

    ''' <summary>
    ''' A mappa összes XML fájljának hozzáadása név szerinti sorrendben
    ''' </summary>
    Public Sub AddSzamlaXmlfromDirectory(ByVal dir As String)
        For Each f As String In XmlFiles(dir)
            AddSzamlaXmlfromFile(f)
        Next
    End Sub

    Protected Overrides Function Body() As IEnumerable(Of XElement)
        Dim ops As New XElement(Api + "annulmentOperations")
        For i As Integer = 0 To operations.Count - 1
            ops.Add(New XElement(Api + "annulmentOperation",
                New XElement(Api + "index", i + 1),
                New XElement(Api + "annulmentOperation", operations(i)(0)),
                New XElement(Api + "invoiceAnnulment", operations(i)(1))))
        Next
        Return {New XElement(Api + "exchangeToken", exchangeToken), ops}
    End Function
End Class
