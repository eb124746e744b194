''' <summary>
''' Az OnlineSzamla.dll beállításai, az OnlineSzamla.dll mellett, OnlineSzamla.xml fájlban
''' </summary>
''' <remarks>Az éles és a teszt rendszer (t_) technikai felhasználója, a szolgáltatás címei és a levelezés fiókja</remarks>
Public Class AppSettings
    Public Property login As String = ""
    Public Property taxNumber As String = ""
    Public Property password As String = ""
    Public Property signKey As String = ""
    Public Property decKey As String = ""
    Public Property t_login As String = ""
    Public Property t_taxNumber As String = ""
    Public Property t_password As String = ""
    Public Property t_signKey As String = ""
    Public Property t_decKey As String = ""
    ''' <summary>A teszt rendszer használata</summary>
    Public Property tesztUsed As Boolean = False
    ''' <summary>Figyelmeztetés küldéskor, ha a teszt rendszer van használatban</summary>
    Public Property tesztWarning As Boolean = False
    ''' <summary>A 3RD validálás engedélyezése</summary>
    Public Property testToolUsing As Boolean = False
    ''' <summary>Az éles szolgáltatás címe</summary>
    Public Property url As String = "https://api.onlineszamla.nav.gov.hu/invoiceService/v3"
    ''' <summary>A teszt szolgáltatás címe</summary>
    Public Property t_url As String = "https://api-test.onlineszamla.nav.gov.hu/invoiceService/v3"
    ''' <summary>SMTP kiszolgáló</summary>
    Public Property smtpServer As String = "localhost"
    Public Property smtpPort As Integer = 25
    Public Property smtpUser As String = ""
    Public Property smtpPassword As String = ""
    Public Property smtpSSL As Boolean = False
    ''' <summary>A levél feladója</summary>
    Public Property mailFrom As String = ""
    ''' <summary>A levél címzettje</summary>
    Public Property mailTo As String = ""

    ''' <summary>
    ''' A beállítás fájl elérési útvonala: OnlineSzamla.xml az OnlineSzamla.dll mellett
    ''' </summary>
    Private Shared Function FilePath() As String
        Return Path.Combine(Path.GetDirectoryName(GetType(AppSettings).Assembly.Location), "OnlineSzamla.xml")
    End Function

    ''' <summary>
    ''' Beállítások betöltése; fájl hiányában az alapértékek
    ''' </summary>
    Public Function Load() As AppSettings
        If Not File.Exists(FilePath()) Then Return New AppSettings
        Using sr As New StreamReader(FilePath())
            Return CType(New XmlSerializer(GetType(AppSettings)).Deserialize(sr), AppSettings)
        End Using
    End Function

    ''' <summary>
    ''' Beállítások mentése
    ''' </summary>
    Public Sub Save()
        Using sw As New StreamWriter(FilePath(), False, Encoding.UTF8)
            Dim xs As New XmlSerializer(GetType(AppSettings))
            xs.Serialize(sw, Me)
        End Using
    End Sub
End Class
