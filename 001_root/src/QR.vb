' Talks to portal endpoints over HTTPS. Each shared function posts a form-encoded body with
' account credentials, a database name and its own fields, reads the JSON reply into
' WebResponseMessage and returns one part of it. Get_QR_Info returns the QR_Code on status "ok",
' Get_User_Info returns the User on "success", and Create_User returns the created ID on "ok".
' Every other status and every exception becomes Nothing or -1. The functions share no state and
' can be called in any order.
Imports System
Imports System.Text

Imports System.IO
Imports System.Net
Imports System.Net.Mail

Imports Newtonsoft.Json

Public Class QR
    Public Shared Function Get_QR_Info(Username As String, Password As String, Database As String, QR As String) As QR_Code
        Try
            ' Every value goes through Uri.EscapeDataString, so "&", "=" or spaces can't break the
            ' form fields; for example, a password "a&b" is sent as "a%26b".
            Dim url As String = "https://portal.example/qr/en/api.php"

            ' 3. Подготви ги POST параметрите
            Dim postData As String = $"user={Uri.EscapeDataString(Username)}&passw={Uri.EscapeDataString(Password)}&database_name={Uri.EscapeDataString(Database)}&guid={Uri.EscapeDataString(QR)}"

            ' 4. Креирај го HTTP захтевот
            Dim request As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"

            ' 5. Прати ги параметрите
            Dim byteArray As Byte() = Encoding.UTF8.GetBytes(postData)
            ' ContentLength must be the UTF-8 byte count, not the character count, and it must be
            ' set before GetRequestStream is called. For example, "ш" is one character but two
            ' bytes.
            request.ContentLength = byteArray.Length

            ' Disposing the request stream completes the body before GetResponse is called.
            Using dataStream As Stream = request.GetRequestStream()
                dataStream.Write(byteArray, 0, byteArray.Length)
            End Using

            ' 6. Прими го одговорот
            Dim response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)

            ' GetResponse throws a WebException for 4xx and 5xx replies, so only successful bodies
            ' reach this reader.
            Using reader As New StreamReader(response.GetResponseStream())
                Dim jsonString As String = reader.ReadToEnd()

                ' 7. Декодирај го JSON-от во класата
                Dim data As WebResponseMessage = JsonConvert.DeserializeObject(Of WebResponseMessage)(jsonString)

                ' ToLower makes the match case-insensitive, so "OK" also counts. An empty body
                ' gives null data and a missing Status gives a null string, and both throw into
                ' the Catch.
                Select Case data.Status.ToLower
                    Case "ok"
                        Return data.QR_Item
                    Case Else
                        Return Nothing
                End Select


            End Using

            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Follows the same request flow as Get_QR_Info but posts the numeric id to get_user_info.php,
    ''' and success here is signalled by "success", not "ok".
    ''' </summary>
    Public Shared Function Get_User_Info(Username As String, Password As String, Database As String, UserId As Integer) As User
        Try
            Dim url As String = "https://portal.example/qr/en/get_user_info.php"

            ' 3. Подготви ги POST параметрите
            Dim postData As String = $"user={Uri.EscapeDataString(Username)}&passw={Uri.EscapeDataString(Password)}&database_name={Uri.EscapeDataString(Database)}&id={Uri.EscapeDataString(UserId.ToString)}"

            ' 4. Креирај го HTTP захтевот
            Dim request As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"

            ' 5. Прати ги параметрите
            Dim byteArray As Byte() = Encoding.UTF8.GetBytes(postData)
            request.ContentLength = byteArray.Length

            Using dataStream As Stream = request.GetRequestStream()
                dataStream.Write(byteArray, 0, byteArray.Length)
            End Using

            ' 6. Прими го одговорот
            Dim response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)

            Using reader As New StreamReader(response.GetResponseStream())
                Dim jsonString As String = reader.ReadToEnd()

                ' 7. Декодирај го JSON-от во класата
                Dim data As WebResponseMessage = JsonConvert.DeserializeObject(Of WebResponseMessage)(jsonString)

                Select Case data.Status.ToLower
                    Case "success"
                        Return data.User_Item
                    Case Else
                        Return Nothing
                End Select

            End Using


        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Posts the person's details with code_id to asign_user.php and returns the created ID. A
    ''' return of -1 means either a non-"ok" status or an exception, so a refusal looks the same as
    ''' a network or parsing failure.
    ''' </summary>
    Public Shared Function Create_User(Username As String, Password As String, Database As String, PersonName As String, PersonSurname As String, Phone As String, Mail As String, CodeID As Integer) As Integer
        Try
            Dim url As String = "https://portal.example/qr/en/asign_user.php"

            ' 3. Подготви ги POST параметрите
            Dim postData As String = $"user={Uri.EscapeDataString(Username)}&passw={Uri.EscapeDataString(Password)}&database_name={Uri.EscapeDataString(Database)}&name={Uri.EscapeDataString(PersonName)}&surname={Uri.EscapeDataString(PersonSurname)}&phone={Uri.EscapeDataString(Phone)}&mail={Uri.EscapeDataString(Mail)}&code_id={Uri.EscapeDataString(CodeID.ToString)}"

            ' 4. Креирај го HTTP захтевот
            Dim request As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"

            ' 5. Прати ги параметрите
            Dim byteArray As Byte() = Encoding.UTF8.GetBytes(postData)
            request.ContentLength = byteArray.Length

            Using dataStream As Stream = request.GetRequestStream()
                dataStream.Write(byteArray, 0, byteArray.Length)
            End Using

            ' 6. Прими го одговорот
            Dim response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)

            Using reader As New StreamReader(response.GetResponseStream())
                Dim jsonString As String = reader.ReadToEnd()

                ' 7. Декодирај го JSON-от во класата
                Dim data As WebResponseMessage = JsonConvert.DeserializeObject(Of WebResponseMessage)(jsonString)

                Select Case data.Status.ToLower
                    Case "ok"
                        ' A missing Created_ID is read as 0, so 0 can come back on "ok"; a
                        ' non-numeric value throws while the JSON is read and gives -1.
                        Return data.Created_ID
                    Case Else
                        Return -1
                End Select

            End Using


        Catch ex As Exception
            Return -1
        End Try
    End Function

End Class

''' <summary>
''' Filled from the QR_Item part of the JSON reply. The nullable properties let a code with no
''' owner, or one not used yet, come back with JSON null read as Nothing, while a JSON null for the
''' plain Integer ID would fail deserialization.
''' </summary>
Public Class QR_Code
    Public Sub New()

    End Sub
    Public Property ID As Integer
    Public Property GUID As String
    Public Property Owner_ID As Integer?
    Public Property Owner_Name As String
    Public Property Owner_Phone As String
    Public Property Owner_Email As String
    Public Property Owner_Surname As String
    Public Property Status As String
    Public Property Hits As Integer?
    Public Property Last_Used_Date As Date?
    Public Property Last_Used_ID As Integer?
End Class
