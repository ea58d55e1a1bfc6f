Imports System.Net.Mail
Imports Telbebex.Setup

Namespace Common

    Public NotInheritable Class Email

        ''' <summary>
        ''' Sends every mail waiting in EmailQueue, at once and in order, through the SMTP host and
        ''' port of the active configuration, from its sender address. A mail leaves the queue
        ''' before it is sent, so one that fails is not sent again: the exception goes to the caller
        ''' and the mails behind it wait for the next call.
        ''' </summary>
        Public Shared Sub SendMailTask()
            Dim config As Configuration = Configuration.Active
            Using client As New SmtpClient(config.SmtpHost, config.SmtpPort)
                Do While EmailQueue.Count > 0
                    Using message As MailMessage = CreateMessage(EmailQueue.Dequeue(), config.EmailFrom)
                        client.Send(message)
                    End Using
                Loop
            End Using
        End Sub

        Private Shared Function CreateMessage(ByVal mail As EmailFields, ByVal from As String) As MailMessage
            Dim message As New MailMessage(from, mail.To) With {.Subject = mail.Subject, .Body = mail.Body}
            If Not String.IsNullOrEmpty(mail.HtmlBody) Then
                message.AlternateViews.Add(AlternateView.CreateAlternateViewFromString(mail.HtmlBody, Nothing, "text/html"))
            End If
            For Each item As EmailFields.Attachment In mail.Attachments
                message.Attachments.Add(New Attachment(item.Stream, item.FileName, item.Type.MediaType))
            Next
            Return message
        End Function

    End Class

End Namespace
