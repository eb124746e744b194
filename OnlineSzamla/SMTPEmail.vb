''' <summary>
''' Levél küldése SMTP-n a beállításokban megadott fiókkal
''' </summary>
Public Class SMTPEmail
    Private s As New AppSettings
    Private files As New List(Of String)
    ''' <summary>A levél tárgya</summary>
    Public Property Subject As String
    ''' <summary>A levél szövege</summary>
    Public Property Body As String

    ''' <param name="loadSettings">True: az SMTP fiók a mentett beállításokból</param>
    Public Sub New(ByVal loadSettings As Boolean)
        If loadSettings Then s = New AppSettings().Load()
    End Sub

    ''' <summary>
    ''' Mellékletek hozzáadása
    ''' </summary>
    Public Sub AddAttachments(ByVal files As List(Of String))
        Me.files.AddRange(files)
    End Sub

    ''' <summary>
    ''' A levél összeállítása és elküldése
    ''' </summary>
    Public Sub Send()
        Using msg As New Net.Mail.MailMessage(s.mailFrom, s.mailTo, If(Subject, ""), If(Body, ""))
            msg.SubjectEncoding = Encoding.UTF8
            msg.BodyEncoding = New UTF8Encoding(False)
            For Each f In files
                msg.Attachments.Add(New Net.Mail.Attachment(f))
            Next
            Dim smtp As New Net.Mail.SmtpClient(s.smtpServer, s.smtpPort) With {.EnableSsl = s.smtpSSL}
            If Not String.IsNullOrEmpty(s.smtpUser) Then smtp.Credentials = New Net.NetworkCredential(s.smtpUser, s.smtpPassword)
            smtp.Send(msg)
        End Using
    End Sub
End Class
