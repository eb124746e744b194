''' <summary>
''' Token kérés; a kapott cseretoken visszafejtve a decKey kulccsal
''' </summary>
Public Class SzlaTokenExchangeRequest
    Inherits SzlaRequest

    ''' <summary>A visszafejtett cseretoken</summary>
    Public decodedExchangeToken As String

    Protected Overrides ReadOnly Property Operation As String = "tokenExchange"

    Protected Overrides Sub ReadResponse(ByVal answer As XElement)
        decodedExchangeToken = Utils.AesDecrypt(answer.Element(Api + "encodedExchangeToken").Value, Utils.decKey)
    End Sub
End Class
