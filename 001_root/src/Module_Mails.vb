' Sends one email per call over SMTP and reports only success as a Boolean, because every
' exception is caught. SendMail and SendMailNonSSL build a System.Net.Mail message and send it
' with System.Net.Mail's SmtpClient, either on port 587 with STARTTLS or on port 2079 without
' encryption. SendMailEx builds the same kind of message with several recipients, CC, BCC and
' attachments, converts it to a MimeKit message and sends it through MailKit on port 465. No state
' is shared, since each call creates, uses and disposes its own message and client.
Imports MailKit.Security
Imports MimeKit
Imports System.Net.Mail
Imports System.Net
Imports System.IO
Module Module_Mails

    ' Функција за испраќање email
    Public Function SendMail(ByVal toAddress As String,
                   ByVal subject As String,
                   ByVal body As String,
                   Optional ByVal isHtml As Boolean = False,
                   Optional ByVal fromDisplayName As String = "Info") As Boolean
        ' Any failure, such as a malformed or empty address, a rejected login or a timeout, lands
        ' in the Catch and becomes False, and no detail of the error is kept.
        Try
            Using mail As New MailMessage()
                ' Постави From и To
                mail.From = New MailAddress("support@notices.example", fromDisplayName)
                mail.To.Add(toAddress)
                mail.Subject = subject
                mail.Body = body
                mail.IsBodyHtml = isHtml
                ' UTF-8 for the body and subject keeps non-ASCII text, such as Cyrillic, intact.
                mail.BodyEncoding = System.Text.Encoding.UTF8
                mail.SubjectEncoding = System.Text.Encoding.UTF8

                ' Конфигурирај SMTP клиент
                Using smtp As New SmtpClient("mail.notices.example", 587)
                    ' On port 587, EnableSsl makes SmtpClient upgrade the plain connection with
                    ' STARTTLS.
                    smtp.EnableSsl = True
                    ' Setting UseDefaultCredentials to False resets Credentials, so this line must
                    ' come before the assignment below.
                    smtp.UseDefaultCredentials = False
                    smtp.Credentials = New Net.NetworkCredential("support@notices.example", "YOUR_PASSWORD_HERE")
                    smtp.DeliveryMethod = SmtpDeliveryMethod.Network
                    ' The value is in milliseconds, so 20000 gives the blocking Send 20 seconds
                    ' before it throws.
                    smtp.Timeout = 20000

                    smtp.Send(mail)
                End Using
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Function SendMailEx(ByVal toAddress As String,
                ByVal subject As String,
                ByVal body As String,
                Optional ByVal ccAddresses As List(Of String) = Nothing,
                Optional ByVal bccAddresses As List(Of String) = Nothing,
                Optional ByVal attachments As List(Of String) = Nothing,
                Optional ByVal isHtml As Boolean = False,
                Optional ByVal fromDisplayName As String = "Info") As Boolean
        Dim mail As MailMessage = Nothing
        Try
            mail = New MailMessage()
            ' Постави From и To
            mail.From = New MailAddress("info@portal.example", fromDisplayName)

            ' Провери дали има повеќе To адреси (со точка-запирка ";")
            Dim toAddresses As String() = toAddress.Split(";"c, StringSplitOptions.None)
            For Each addr As String In toAddresses
                If Not String.IsNullOrWhiteSpace(addr.Trim()) Then
                    mail.To.Add(addr.Trim())
                End If
            Next

            ' Додади CC адреси ако се достапни
            If ccAddresses IsNot Nothing Then
                ' The CC and BCC lists may be Nothing. Blank entries are skipped, and a malformed
                ' entry throws, so nothing is sent.
                For Each cc As String In ccAddresses
                    If Not String.IsNullOrWhiteSpace(cc) Then
                        mail.CC.Add(cc.Trim())
                    End If
                Next
            End If

            ' Додади BCC адреси ако се достапни
            If bccAddresses IsNot Nothing Then
                For Each bcc As String In bccAddresses
                    If Not String.IsNullOrWhiteSpace(bcc) Then
                        mail.Bcc.Add(bcc.Trim())
                    End If
                Next
            End If

            ' Постави ги основните полиња
            mail.Subject = subject
            mail.Body = body
            mail.IsBodyHtml = isHtml
            mail.BodyEncoding = System.Text.Encoding.UTF8
            mail.SubjectEncoding = System.Text.Encoding.UTF8

            ' Додади attachments ако се достапни
            If attachments IsNot Nothing Then
                ' Paths that don't exist are skipped without notice, so the mail still goes out
                ' without that file. Each Attachment opens its file, which is why they are
                ' disposed in Finally.
                For Each attachmentPath As String In attachments
                    If File.Exists(attachmentPath) Then
                        mail.Attachments.Add(New Attachment(attachmentPath))
                    End If
                Next
            End If

            ' Конфигурирај SMTP клиент
            Using smtp As New MailKit.Net.Smtp.SmtpClient()
                smtp.Timeout = 30000
                ' Port 465 expects TLS from the first byte, so SslOnConnect is used instead of
                ' STARTTLS. Connect, Authenticate and Send must run in this order.
                smtp.Connect("mail.portal.example", 465, SecureSocketOptions.SslOnConnect)
                smtp.Authenticate("info@portal.example", "YOUR_PASSWORD_HERE")

                ' MailKit sends only MimeMessage objects, so the System.Net.Mail message, with its
                ' recipients, encodings and attachments, is converted here.
                smtp.Send(MimeMessage.CreateFromMailMessage(mail))
                ' Disconnect(True) sends QUIT for a clean close. If Send throws, this line is
                ' skipped and the Using block only disposes the client.
                smtp.Disconnect(True)
            End Using
            Return True
        Catch ex As Exception
            Console.WriteLine($"Error sending email: {ex.Message}")
            Return False
        Finally
            ' Attachments hold open file streams, and disposing them releases the files. These
            ' Dispose calls run whether or not Send succeeds.
            If mail IsNot Nothing Then
                For Each mailAttachment In mail.Attachments
                    mailAttachment.Dispose()
                Next
                mail.Dispose()
            End If
        End Try
    End Function

    ' Функција за испраќање email без SSL
    Public Function SendMailNonSSL(ByVal toAddress As String,
                                   ByVal subject As String,
                                   ByVal body As String,
                                   Optional ByVal isHtml As Boolean = False) As Boolean
        ' Both objects are declared outside the Try so that Finally can dispose whichever of them
        ' were created before a failure.
        Dim mail As MailMessage = Nothing
        Dim smtpClient As System.Net.Mail.SmtpClient = Nothing
        Try
            mail = New MailMessage()
            mail.From = New MailAddress("info@portal.example")
            mail.To.Add(toAddress)
            mail.Subject = subject
            mail.Body = body
            mail.IsBodyHtml = isHtml


            smtpClient = New System.Net.Mail.SmtpClient("mail.portal.example", 2079)

            ' With EnableSsl set to False there is no STARTTLS, so the login and the message
            ' travel unencrypted. No Timeout is set, so the SmtpClient default applies.
            smtpClient.EnableSsl = False

            smtpClient.UseDefaultCredentials = False
            smtpClient.Credentials = New NetworkCredential("info@portal.example", "YOUR_PASSWORD_HERE")

            smtpClient.Send(mail)

            Return True
        Catch ex As Exception
            Console.WriteLine($"Error sending email: {ex.Message}")
            Return False
        Finally
            If mail IsNot Nothing Then
                mail.Dispose()
            End If
            If smtpClient IsNot Nothing Then
                smtpClient.Dispose()
            End If
        End Try
    End Function


End Module
