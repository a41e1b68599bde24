Imports MailKit.Net.Smtp
Imports MailKit.Security
Imports MimeKit

''' <summary>
''' Sends the program's messages by SMTP, one connection per message, with SSL when the settings
''' say so and with authentication when the server requires it.
''' </summary>
Public Class SmtpClientSSL
    Private _server As String
    Private _port As Integer
    Private _ssl As Boolean
    Private _auth As Boolean
    Private _user As String
    Private _password As String

    Sub New(ByVal server As String, ByVal port As Integer, ByVal ssl As Boolean, ByVal auth As Boolean, ByVal user As String, ByVal password As String)
        _server = server
        _port = port
        _ssl = ssl
        _auth = auth
        _user = user
        _password = password
    End Sub

    Private Function Connect() As SmtpClient
        Dim client As New SmtpClient()
        client.Connect(_server, _port, If(_ssl, SecureSocketOptions.Auto, SecureSocketOptions.None))
        If _auth Then client.Authenticate(_user, _password)
        Return client
    End Function

    ''' <summary>
    ''' True when the server answers and, with authentication, accepts the credentials.
    ''' </summary>
    Public Function TestConnection() As Boolean
        Try
            Using client As SmtpClient = Connect()
                client.Disconnect(True)
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The subject is the program's word followed by the type the body names. With hasAttachment
    ''' the bytes travel as an attachment called attachmentName.
    ''' </summary>
    Public Function SendMessageSSL(ByVal from As String, ByVal [to] As String, ByVal body As String, ByVal hasAttachment As Boolean, ByVal highPriority As Boolean, ByVal attachmentName As String, Optional ByVal attachment() As Byte = Nothing) As Boolean
        Try
            Dim message As New MimeMessage()
            message.From.Add(MailboxAddress.Parse(from))
            message.To.Add(MailboxAddress.Parse([to]))
            message.Subject = Constants.MAILSUBJECT & " " & System.Text.RegularExpressions.Regex.Match(body, "<Type>\s*(\w+)").Groups(1).Value
            If highPriority Then message.Priority = MessagePriority.Urgent
            Dim builder As New BodyBuilder With {.TextBody = body}
            If hasAttachment Then builder.Attachments.Add(attachmentName, attachment)
            message.Body = builder.ToMessageBody()
            Using client As SmtpClient = Connect()
                client.Send(message)
                client.Disconnect(True)
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
