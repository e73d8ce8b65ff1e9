' Builds HTML emails from fixed templates and sends them over SMTP with MailKit and MimeKit. The
' module holds the connection and sender settings as private constants, and two public HTML
' templates containing %name% tokens. Send_Mail_New_User copies one template, fills its tokens
' with HTML-encoded values and passes the result to Send_Mail. Send_Mail wraps the body in a MIME
' message, then opens, authenticates, uses and closes one SMTP connection per message. Nothing is
' retried or caught, so any parse, connection or send error reaches the caller.
Imports MimeKit
Imports MailKit.Net.Smtp
Imports MailKit.Security

Module Mails_Module
#Region "CREDENTIALS"
    ''' <summary>
    ''' Host and port go only to client.Connect below. Port 465 is the implicit-TLS SMTP port, which
    ''' is why Connect uses SslOnConnect. If the port changes to a STARTTLS port such as 587, the
    ''' socket option there has to change with it.
    ''' </summary>
    Private Const MailHost As String = "mail.sample-co.example"
    Private Const MailPort As Integer = 465
    ''' <summary>
    ''' Username and password are passed to client.Authenticate on every send. They are compiled in,
    ''' so changing them means rebuilding the module.
    ''' </summary>
    Private Const MailUsername As String = "info@sample-co.example"
    Private Const MailPassword As String = "YOUR_MAIL_PASSWORD"
    ''' <summary>
    ''' Display name and address for the From header of every message this module sends, whatever
    ''' the recipient or template.
    ''' </summary>
    Private Const MailFromEmail As String = "info@sample-co.example"
    Private Const MailFromName As String = "Sample Co"
#End Region
    ''' <summary>
    ''' Registration template with the tokens %company%, %db%, %code%, %user% and %password%. No
    ''' method in this module fills it. Whoever does must replace those exact tokens and should
    ''' HTML-encode the values, as Send_Mail_New_User does. Note that it uses %user%, not
    ''' %username%. Because it is a public read-write property, any caller can swap the template at
    ''' run time.
    ''' </summary>
    Public Property Mail_Content_New_User_Registration As String = "<!DOCTYPE html>
<html lang=""mk"">
<head>
  <meta charset=""UTF-8"">
  <title>Finmath Registration</title>
</head>
<body style=""margin:0;padding:0;background:#f5f7fa;"">
  <center style=""width:100%;background:#f5f7fa;padding:20px 0;"">
    <table role=""presentation"" cellspacing=""0"" cellpadding=""0"" border=""0"" width=""100%"" style=""max-width:700px;background:#ffffff;border-radius:12px;box-shadow:0 8px 20px rgba(0,0,0,0.1);font-family:Segoe UI,Arial,sans-serif;"">
      <!-- Header -->
      <tr>
        <td align=""center"" style=""background:linear-gradient(135deg,#667eea,#764ba2);padding:25px 20px;color:#ffffff;border-radius:12px 12px 0 0;"">
          <h2 style=""margin:0;font-size:20px;font-weight:600;"">✅ Книговодство креирано</h2>
        </td>
      </tr>
      <!-- Body -->
      <tr>
        <td style=""padding:30px;color:#333;font-size:14px;line-height:1.6;"">
          <p style=""margin:0 0 15px 0;"">Почитуван/а,</p>

          <!-- Success message -->
          <div style=""background:#e8f9e9;border:1px solid #b2e0b2;border-radius:8px;padding:12px 15px;margin-bottom:20px;color:#1a7f37;font-weight:600;"">
            Вашето книговодство е успешно креирано!
          </div>

          <!-- Details card -->
          <div style=""background:#f8f9fa;border-radius:8px;padding:20px;margin-bottom:20px;border:1px solid #e1e5ea;"">
            <h3 style=""margin:0 0 10px 0;font-size:16px;color:#495057;"">Детали за книговодството:</h3>
            <table role=""presentation"" width=""100%"" cellspacing=""0"" cellpadding=""0"" style=""border-collapse:collapse;font-size:14px;"">
              <tr>
                <td style=""padding:8px 0;font-weight:600;width:40%;color:#495057;"">Назив на книговодство:</td>
                <td style=""padding:8px 0;"">%company%</td>
              </tr>
              <tr>
                <td style=""padding:8px 0;font-weight:600;width:40%;color:#495057;"">Име на база:</td>
                <td style=""padding:8px 0;"">%db%</td>
              </tr>
              <tr>
                <td style=""padding:8px 0;font-weight:600;width:40%;color:#495057;"">Код за регистрација:</td>
                <td style=""padding:8px 0;""><b>%code%</b></td>
              </tr>
            </table>
          </div>

          <!-- Credentials card -->
          <div style=""background:#fff8e5;border:1px solid #ffeaa7;border-radius:8px;padding:20px;margin-bottom:20px;"">
            <h3 style=""margin:0 0 10px 0;font-size:16px;color:#856404;"">🔐 Најавни податоци:</h3>
            <table role=""presentation"" width=""100%"" cellspacing=""0"" cellpadding=""0"" style=""border-collapse:collapse;font-size:14px;"">
              <tr>
                <td style=""padding:8px 0;font-weight:600;width:40%;color:#495057;"">Корисничко име:</td>
                <td style=""padding:8px 0;"">%user%</td>
              </tr>
              <tr>
                <td style=""padding:8px 0;font-weight:600;width:40%;color:#495057;"">Лозинка:</td>
                <td style=""padding:8px 0;"">%password%</td>
              </tr>
            </table>
          </div>

          <!-- Warning -->
          <div style=""background:#e8f5e9;border:1px solid #c3e6cb;border-radius:8px;padding:15px;margin-bottom:20px;text-align:center;"">
            <strong>⚠️ Важно:</strong> Ве молиме чувајте ги овие информации на безбедно место.
          </div>

          <!-- Signature -->
          <p style=""margin:0 0 10px 0;"">Со почит,<br><strong>Тимот на Finmath</strong></p>

          <!-- Contacts -->
          <p style=""margin:0 0 5px 0;"">
            📞 <a href=""tel:+38970000000"" style=""color:#667eea;text-decoration:none;"">+389 70 000 000</a>
          </p>
          <p style=""margin:0 0 15px 0;"">
            🌐 <a href=""https://www.sample-co.example/software/finmath"" target=""_blank"" style=""color:#667eea;text-decoration:none;"">Посетете не: sample-co.example</a>
          </p>
          <p>
            <a href=""https://www.sample-co.example/software/finmath"" target=""_blank"" style=""display:inline-block;background:#667eea;color:#fff;padding:12px 25px;border-radius:50px;text-decoration:none;font-weight:600;"">Кон нашата платформа</a>
          </p>
        </td>
      </tr>
      <!-- Footer -->
      <tr>
        <td align=""center"" style=""padding:20px;background:#f8f9fa;color:#6c757d;font-size:12px;border-radius:0 0 12px 12px;"">
          <p style=""margin:0 0 5px 0;"">Оваа порака е автоматски генерирана. Ве молиме не одговарајте на овој е-маил.</p>
          <p style=""margin:0;"">© 2025 Finmath. Сите права се задржани.</p>
        </td>
      </tr>
    </table>
  </center>
</body>
</html>"

    ''' <summary>
    ''' New-user template. %fullname% appears twice, once in the greeting and once in the details
    ''' table. The other tokens are %code%, %phone%, %email%, %username% and %password%. Some
    ''' segments are joined with &amp; vbLf, so those breaks are always LF, while breaks inside each
    ''' literal follow the source file's line endings. Line breaks make no difference to how the
    ''' HTML renders.
    ''' </summary>
    Public Property Mail_Content_New_User As String = "<!DOCTYPE html>
<html lang=""mk"">
<head>
  <meta charset=""UTF-8"">
  <title>Sample Co Нова Корисничка Сметка</title>
</head>
<body style=""margin:0;padding:0;background:#f5f7fa;"">
  <center style=""width:100%;background:#f5f7fa;padding:20px 0;"">
    <table role=""presentation"" cellspacing=""0"" cellpadding=""0"" border=""0"" width=""100%"" style=""max-width:700px;background:#ffffff;border-radius:12px;box-shadow:0 8px 20px rgba(0,0,0,0.1);font-family:Segoe UI,Arial,sans-serif;"">
      <!-- Header -->
      <tr>
        <td align=""center"" style=""background:linear-gradient(135deg,#667eea,#764ba2);padding:25px 20px;color:#ffffff;border-radius:12px 12px 0 0;"">
          <h2 style=""margin:0;font-size:20px;font-weight:600;"">Нова корисничка сметка</h2>" & vbLf & "        </td>
      </tr>
      <!-- Body -->
      <tr>
        <td style=""padding:30px;color:#333;font-size:14px;line-height:1.6;"">
          <p style=""margin:0 0 15px 0;"">Почитуван/а %fullname%,</p>

          <!-- Success message -->
          <div style=""background:#e8f9e9;border:1px solid #b2e0b2;border-radius:8px;padding:12px 15px;margin-bottom:20px;color:#1a7f37;font-weight:600;"">
            Вашата корисничка сметка е успешно креирана!
          </div>

          <!-- Verification Code Section -->
          <div style=""background:#f0f8ff;border:1px solid #d1e7ff;border-radius:8px;padding:20px;margin-bottom:20px;text-align:center;"">
            <h3 style=""margin:0 0 15px 0;font-size:18px;color:#333;"">Код за потврда на регистрација</h3>" & vbLf & "            <p style=""margin:0 0 15px 0;"">
                За да ја активирате вашата сметка, внесете го следниот код во платформата
                <span style=""font-weight:bold; color:#1e90ff;"">Sample Co</span>:
            </p>
            
            <div style=""background:#ffffff;border:2px dashed #667eea;border-radius:6px;padding:15px;margin:15px auto;display:inline-block;"">
              <div style=""font-size:24px;font-weight:700;letter-spacing:8px;color:#333;font-family:monospace;"">
                %code%
              </div>
            </div>
            
            <p style=""margin:15px 0 0 0;color:#666;font-size:13px;"">
              <strong>Не го споделувајте овој код со никого.</strong>" & vbLf & "            </p>
          </div>

          <!-- Warning about sharing code -->
          <div style=""background:#fff3cd;border:1px solid #ffeaa7;border-radius:8px;padding:15px;margin-bottom:20px;"">
            <h4 style=""margin:0 0 10px 0;color:#856404;font-size:14px;"">Безбедносна напомена</h4>" & vbLf & "            <p style=""margin:0;color:#856404;font-size:13px;"">
              Не го споделувајте овој код со никого, особено ако ви кажат дека работат за <span style=""font-weight:bold; color:#1e90ff;"">Sample Co</span>. 
            </p>
            <p style=""margin:0;color:#856404;font-size:13px;"">
              Тие може да се обидуваат да ја хакираат вашата сметка.
            </p>
          </div>

          <!-- Details card -->
          <div style=""background:#f8f9fa;border-radius:8px;padding:20px;margin-bottom:20px;border:1px solid #e1e5ea;"">
            <h3 style=""margin:0 0 10px 0;font-size:16px;color:#495057;"">Детали за вашата сметка:</h3>
            <table role=""presentation"" width=""100%"" cellspacing=""0"" cellpadding=""0"" style=""border-collapse:collapse;font-size:14px;"">
              <tr>
                <td style=""padding:8px 0;font-weight:600;width:40%;color:#495057;"">Име и презиме:</td>
                <td style=""padding:8px 0;"">%fullname%</td>
              </tr>
              <tr>
                <td style=""padding:8px 0;font-weight:600;width:40%;color:#495057;"">Телефон:</td>
                <td style=""padding:8px 0;"">%phone%</td>
              </tr>
              <tr>
                <td style=""padding:8px 0;font-weight:600;width:40%;color:#495057;"">Е-пошта:</td>
                <td style=""padding:8px 0;"">%email%</td>
              </tr>
            </table>
          </div>

          <!-- Credentials card -->
          <div style=""background:#fff8e5;border:1px solid #ffeaa7;border-radius:8px;padding:20px;margin-bottom:20px;"">
            <h3 style=""margin:0 0 10px 0;font-size:16px;color:#856404;"">Најавни податоци:</h3>" & vbLf & "            <table role=""presentation"" width=""100%"" cellspacing=""0"" cellpadding=""0"" style=""border-collapse:collapse;font-size:14px;"">
              <tr>
                <td style=""padding:8px 0;font-weight:600;width:40%;color:#495057;"">Корисничко име:</td>
                <td style=""padding:8px 0;"">%username%</td>
              </tr>
              <tr>
                <td style=""padding:8px 0;font-weight:600;width:40%;color:#495057;"">Лозинка:</td>
                <td style=""padding:8px 0;"">%password%</td>
              </tr>
            </table>
          </div>

          <!-- Instructions -->
          <div style=""background:#e8f5e9;border:1px solid #c3e6cb;border-radius:8px;padding:15px;margin-bottom:20px;"">
            <h4 style=""margin:0 0 10px 0;color:#155724;"">Чекори за активација:</h4>" & vbLf & "            <ol style=""margin:0;padding-left:20px;"">
              <li style=""margin-bottom:5px;"">Внесете го горенаведениот код за потврда во платформата</li>
              <li style=""margin-bottom:5px;"">Најавете се со дадените корисничко име и лозинка</li>
              <li style=""margin-bottom:5px;"">Запознајте се со интерфејсот и функционалностите</li>
              <li>Контактирајте не за било какви прашања</li>
            </ol>
          </div>

          <!-- Signature -->
          <p style=""margin:0 0 10px 0;"">Со почит,<br><strong>Тимот на Sample Co</strong></p>

          <!-- Contacts -->
          <p style=""margin:0 0 5px 0;"">
            Телефон: <a href=""tel:+38970000000"" style=""color:#667eea;text-decoration:none;"">+389 70 000 000</a>" & vbLf & "          </p>
          <p style=""margin:0 0 15px 0;"">
            Веб: <a href=""https://www.sample-co.example"" target=""_blank"" style=""color:#667eea;text-decoration:none;"">sample-co.example</a>" & vbLf & "          </p>
          <p>
            <a href=""https://www.sample-co.example"" target=""_blank"" style=""display:inline-block;background:#667eea;color:#fff;padding:12px 25px;border-radius:50px;text-decoration:none;font-weight:600;"">Кон нашата платформа</a>
          </p>
        </td>
      </tr>
      <!-- Footer -->
      <tr>
        <td align=""center"" style=""padding:20px;background:#f8f9fa;color:#6c757d;font-size:12px;border-radius:0 0 12px 12px;"">
          <p style=""margin:0 0 5px 0;"">Оваа порака е автоматски генерирана. Ве молиме не одговарајте на овој е-маил.</p>
          <p style=""margin:0;"">© 2015 <a href=""https://www.sample-co.example"" target=""_blank"" style=""font-weight:bold;color:#1e90ff;text-decoration:none;"">Sample Co</a>. Сите права се задржани.</p>" & vbLf & "        </td>
      </tr>
    </table>
  </center>
</body>
</html>"



    ''' <summary>
    ''' Испраќање на мејл за нов корисник.
    ''' </summary>
    Sub Send_Mail_New_User(ByVal to_email As String, ByVal fullname As String, ByVal code As String, ByVal phone As String,
                           ByVal email As String, ByVal user As String, ByVal password As String)

        ' Copies the reference to the template. Strings are immutable, so each Replace builds a
        ' new string and the shared template property stays untouched for later calls.
        ' String.Replace substitutes every occurrence, so both %fullname% tokens get the same
        ' value.
        Dim mailBody As String = Mail_Content_New_User

        ' Replace placeholders with actual data
        mailBody = mailBody.Replace("%fullname%", System.Net.WebUtility.HtmlEncode(fullname))
        ' Every value is HTML-encoded before insertion, so markup characters show as text and
        ' cannot alter the layout. For example, a phone "070<1>" becomes "070&lt;1&gt;". A token
        ' that is misspelled in the template is simply left in the mail as literal text.
        mailBody = mailBody.Replace("%code%", System.Net.WebUtility.HtmlEncode(code))
        mailBody = mailBody.Replace("%phone%", System.Net.WebUtility.HtmlEncode(phone))
        mailBody = mailBody.Replace("%email%", System.Net.WebUtility.HtmlEncode(email))
        mailBody = mailBody.Replace("%username%", System.Net.WebUtility.HtmlEncode(user))
        mailBody = mailBody.Replace("%password%", System.Net.WebUtility.HtmlEncode(password))


        ' to_email decides where the message goes. The email argument is only displayed in the
        ' details table, so the two can differ. The subject line is fixed and does not depend on
        ' the arguments.
        Send_Mail(to_email, "Креиран корисник - Sample Co", mailBody)
    End Sub

    ''' <summary>
    ''' Генерално испраќање на мејл преку SMTP.
    ''' </summary>
    ''' <remarks>
    ''' # Mail / Email
    ''' </remarks>
    Sub Send_Mail(ByVal to_email As String, ByVal subject As String, ByVal body As String)
        ' ServicePointManager.SecurityProtocol is a process-wide setting. Assigning it here
        ' replaces whatever protocols were enabled before for every later System.Net connection in
        ' the application, not just for this send.
        System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12

        ' The message is built fully before any network activity, so an address problem fails
        ' before a connection is opened.
        Dim message = New MimeMessage()
        message.From.Add(New MailboxAddress(MailFromName, MailFromEmail))
        ' MailboxAddress.Parse throws a MimeKit ParseException when to_email is not a valid
        ' address. This string holds exactly one recipient, so the message has a single To entry
        ' and no Cc or Bcc.
        message.[To].Add(MailboxAddress.Parse(to_email))
        message.Subject = subject

        ' With only HtmlBody set and no attachments, BodyBuilder produces a single text/html part
        ' with no plain-text alternative. Anything passed as body is sent as raw HTML, which is
        ' why callers encode their inserted values first.
        message.Body = New BodyBuilder() With {
            .HtmlBody = body
        }.ToMessageBody()


        ' A new client is created and connected for each message. The Using block disposes it even
        ' when Connect, Authenticate or Send throws. Because there is no Try, that exception then
        ' propagates to the caller, and no partial retry happens.
        Using client = New SmtpClient()
            ' MailKit's Timeout is in milliseconds and applies to each network operation, so 30000
            ' allows 30 seconds per step, not for the whole send.
            client.Timeout = 30000 ' 30 seconds
            ' SslOnConnect starts the TLS handshake as soon as the socket opens, before any SMTP
            ' command is exchanged. This matches port 465. Against a server expecting plain text
            ' first, the handshake would fail here.
            client.Connect(MailHost, MailPort, SecureSocketOptions.SslOnConnect)
            ' Credentials come from the module constants, not from the caller. If the server
            ' rejects them, MailKit raises an authentication exception, and the message is never
            ' sent.
            client.Authenticate(MailUsername, MailPassword)
            client.Send(message)
            ' Passing True sends QUIT so the server ends the session cleanly before Using disposes
            ' the client. It is reached only after Send has returned successfully.
            client.Disconnect(True)
        End Using
    End Sub


End Module
