Imports System.Net
Imports System.Net.Mail


''' <summary>
''' Sends single mail messages over SMTP using the account held in the public login fields.
''' </summary>
Public Class gmail

    Public login_mail As String = "no-reply@fidelity.example"
    Public login_password As String = "<SMTP_PASSWORD>"
    Public login_nome As String = ""     'nome che ci viene visualizzato sulla casella del destinatario.
    ''' <summary>
    ''' invia_mail replaces this with a new MailMessage on each call and disposes it at the end, so
    ''' between calls it holds a disposed message.
    ''' </summary>
    Private mail As New MailMessage

    ''' <summary>
    ''' Sends one message through smtp.gmail.com on port 587 with EnableSsl, logging in as
    ''' login_mail. Any exception gives False, and the client and message are disposed in Finally
    ''' either way.
    ''' </summary>
    Function invia_mail(ByVal mailto As String, ByVal oggetto As String, ByVal body As String) As Boolean

        Dim s As New SmtpClient
        s.Credentials = New NetworkCredential(login_mail, login_password)
        s.Port = 587
        s.Host = "smtp.gmail.com"
        s.EnableSsl = True

        mail = New MailMessage
        Try
            mail.From = New MailAddress(login_mail, login_nome, System.Text.Encoding.UTF8)
            ' To.Add throws FormatException on a malformed address; the Catch turns this into
            ' False.
            mail.To.Add(mailto)
            mail.Subject = oggetto
            mail.Body = body

            mail.DeliveryNotificationOptions = DeliveryNotificationOptions.OnFailure

            mail.ReplyTo = New MailAddress(login_mail)


            s.Send(mail)
            Return True

        Catch ex As Exception
            Return False

        Finally
            mail.Dispose()
            s.Dispose()
        End Try


    End Function

End Class
