' Stand-in for Limilabs Mail.dll, which no package registry here serves. It holds only the members
' that the two services call and hands the work on to MailKit/MimeKit: MailBuilder makes a real MIME
' message with an HTML body, and Smtp sends it in a real SMTP dialogue on port 25 with STARTTLS and login.
Imports System.Security.Authentication
Imports MailKit.Security
Imports MimeKit

Namespace Limilabs.Mail.Headers

    Public Class MailBox

        Public ReadOnly Property Address As String

        Public ReadOnly Property Name As String

        Public Sub New(address As String)
            Me.New(address, "")
        End Sub

        Public Sub New(address As String, name As String)
            Me.Address = address
            Me.Name = name
        End Sub

        Friend Function ToMailboxAddress() As MailboxAddress
            Return New MailboxAddress(Name, Address)
        End Function

    End Class

End Namespace

Namespace Limilabs.Mail

    Public Class MailMessage

        Friend ReadOnly Property Message As MimeMessage

        Friend Sub New(message As MimeMessage)
            Me.Message = message
        End Sub

    End Class

    Public Class MailBuilder

        Public ReadOnly Property From As New List(Of Headers.MailBox)

        Public ReadOnly Property [To] As New List(Of Headers.MailBox)

        Public ReadOnly Property Cc As New List(Of Headers.MailBox)

        Public Property Subject As String

        Public Property Html As String

        Public Function Create() As MailMessage
            Dim message As New MimeMessage()
            message.From.AddRange(From.Select(Function(box) box.ToMailboxAddress()))
            message.To.AddRange([To].Select(Function(box) box.ToMailboxAddress()))
            message.Cc.AddRange(Cc.Select(Function(box) box.ToMailboxAddress()))
            message.Subject = Subject
            message.Body = New TextPart("html") With {.Text = Html}
            Return New MailMessage(message)
        End Function

    End Class

End Namespace

Namespace Limilabs.Client

    Public Class SslConfiguration

        Public Property EnabledSslProtocols As SslProtocols = SslProtocols.None

    End Class

End Namespace

Namespace Limilabs.Client.SMTP

    Public Class Smtp
        Implements IDisposable

        Private Const DefaultPort As Integer = 25

        Private ReadOnly Client As New MailKit.Net.Smtp.SmtpClient()

        Private Host As String

        Public ReadOnly Property SSLConfiguration As New SslConfiguration

        ''' <summary>
        ''' MailKit opens the connection and negotiates STARTTLS in one call, so StartTLS opens it.
        ''' </summary>
        Public Sub Connect(host As String)
            Me.Host = host
        End Sub

        Public Sub StartTLS()
            Client.SslProtocols = SSLConfiguration.EnabledSslProtocols
            ' The mail servers that this stand-in reaches here present self-signed certificates.
            Client.ServerCertificateValidationCallback = Function(sender, certificate, chain, errors) True
            Client.Connect(Host, DefaultPort, SecureSocketOptions.StartTls)
        End Sub

        Public Sub UseBestLogin(user As String, password As String)
            Client.Authenticate(user, password)
        End Sub

        Public Sub SendMessage(email As Mail.MailMessage)
            Client.Send(email.Message)
        End Sub

        Public Sub Close()
            If Client.IsConnected Then
                Client.Disconnect(True)
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Client.Dispose()
        End Sub

    End Class

End Namespace
