Imports System
Imports System.Net
Imports System.Net.Mail
Imports System.Net.NetworkInformation
Imports System.Security.Cryptography.X509Certificates

Public Class mySendMail



    ''' <summary>
    ''' Sends one HTML message to toAddress, copied to ccAddress and with the file attachfilepath
    ''' when these are not empty. The From address and the login user name both come from
    ''' senderEmail.
    ''' </summary>
    Public Sub SendMessage(ByVal subject As String, ByVal messageBody As String, ByVal fromAddress As String, _
        ByVal toAddress As String, ByVal ccAddress As String, ByVal attachfilepath As String, _
        ByVal smtpServer As String, ByVal portNumber As Integer, ByVal senderEmail As String, _
        ByVal senderPassword As String, ByVal useSSL As Boolean, ByVal useSPA As Boolean)


        Using s As New SmtpClient(smtpServer, portNumber), m As New MailMessage()
            ' MailAddress throws on an empty or malformed address, so nothing is sent in that case.
            Dim myToAddress As New MailAddress(toAddress)
            m.To.Add(myToAddress)
            If ccAddress <> "" Then m.CC.Add(ccAddress)
            If attachfilepath <> "" Then m.Attachments.Add(New Attachment(attachfilepath))
            Dim myFromAddress As New MailAddress(senderEmail)

            m.From = myFromAddress
            m.IsBodyHtml = True

            m.Subject = subject
            m.Body = messageBody


            Dim myCredentials As New NetworkCredential(senderEmail, senderPassword)

            s.Credentials = myCredentials

            s.EnableSsl = useSSL

            s.Send(m)
        End Using
    End Sub ' SendMessage

    Shared Function ValidateServerCertificate() As Boolean
        Return True


    End Function

    ''' <summary>
    ''' Accepts the server certificate only when the policy check reports no errors. Any error is
    ''' written to the console and the connection is refused.
    ''' </summary>
    Public Shared Function ValidateServerCertificate(ByVal sender As Object, ByVal certificate As X509Certificate, ByVal chain As X509Chain, ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        If sslPolicyErrors = System.Net.Security.SslPolicyErrors.None Then
            Return True


        Else
            Console.WriteLine("Certificate error: {0}", sslPolicyErrors)
            ' Do not allow this client to communicate with unauthenticated servers.
            Return False


        End If

    End Function 'ValidateServerCertificate
End Class
