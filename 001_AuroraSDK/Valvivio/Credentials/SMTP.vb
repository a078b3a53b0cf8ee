Imports System.Net
Imports System.Net.Mail

Partial Public Class ApplicationSettings

    Private Shared _smtp As SMTP

    ''' <summary>The mail server of the application (table smtp_settings).</summary>
    Public Shared ReadOnly Property SMTP As SMTP
        Get
            SyncLock SettingsLock
                If _smtp Is Nothing Then _smtp = New SMTP()
                Return _smtp
            End SyncLock
        End Get
    End Property

End Class

''' <summary>Sends mail through the SMTP server that the application settings name.</summary>
Public Class SMTP

    Friend Sub New()
    End Sub

    ''' <summary>Sends the message to the recipients, with the files named in attachments; False when the server refuses it.</summary>
    Public Function SendEmail(recipients As String(), subject As String, body As String, attachments As IEnumerable(Of String), isBodyHtml As Boolean) As Boolean
        Dim settings = Db.Table("SELECT * FROM smtp_settings WHERE id = 1").Rows(0)
        Using message As New MailMessage(), client As New SmtpClient(CStr(settings("host")), CInt(settings("port")))
            message.From = New MailAddress(CStr(settings("sender")))
            For Each recipient In recipients
                message.To.Add(recipient)
            Next
            message.Subject = subject
            message.Body = body
            message.IsBodyHtml = isBodyHtml
            If attachments IsNot Nothing Then
                For Each path In attachments
                    message.Attachments.Add(New Attachment(path))
                Next
            End If
            client.EnableSsl = CBool(settings("enable_ssl"))
            If settings("user_name") IsNot DBNull.Value Then client.Credentials = New NetworkCredential(CStr(settings("user_name")), If(TryCast(settings("password"), String), ""))
            Try
                client.Send(message)
                Return True
            Catch ex As SmtpException
                Return False
            End Try
        End Using
    End Function

End Class
