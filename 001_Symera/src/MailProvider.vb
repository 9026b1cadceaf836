''' <summary>
''' A mail made from a template under EmailTemplates: its first line is the subject, the rest the
''' body, and {0}, {1}, {2} stand for the keywords in the order given (user name, directory name,
''' link name). It is sent with the SMTP settings.
''' </summary>
Public Class MailProvider
    Private Subject As String
    Private Body As String
    Private ToAddress As String

    Public Sub New(ByVal TemplatePath As String, ByVal ToAddress As String, ByVal Keywords As String())
        Dim Parts As String() = System.IO.File.ReadAllText(TemplatePath).Split(New Char() {ControlChars.Lf}, 2)
        Subject = String.Format(Parts(0).Trim(), Keywords)
        Body = String.Format(Parts(1), Keywords)
        Me.ToAddress = ToAddress
    End Sub

    Public Sub SendMessage()
        Dim s As New SettingsProvider
        Dim Client As New System.Net.Mail.SmtpClient(s.SmtpServer, s.SmtpPort)
        If Not String.IsNullOrEmpty(s.SmtpUsername) Then
            Client.Credentials = New System.Net.NetworkCredential(s.SmtpUsername, s.SmtpPassword)
        End If
        Client.Send(New System.Net.Mail.MailMessage(s.MailFrom, ToAddress, Subject, Body))
    End Sub
End Class
