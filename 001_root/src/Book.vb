' Holds book records and their list wrappers, and sends one book transfer to a remote PHP endpoint
' as a form post. Books, Book_Requests and Book_Transfers each wrap a list that can be replaced.
' The two transfer classes carry the same Register_Transfer: it serializes a Book_Transfer to
' JSON, URL-encodes it with the credentials, posts it, and turns the JSON reply into a
' WebResponseMessage. Book keeps both a Subject_ID and an optional Subject object, and only the
' object drives the display title.
Imports System.IO
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json

Public Class Books
    ''' <summary>
    ''' Starts as an empty list, so List is only Nothing if a caller assigns Nothing through the
    ''' setter.
    ''' </summary>
    Private _List As List(Of Book) = New List(Of Book)
    Public Property List As List(Of Book)
        Get
            Return _List
        End Get
        Set(ByVal value As List(Of Book))
            _List = value
        End Set
    End Property
End Class

Public Class Book
    Private _ID As Integer
    Private _Title As String
    ''' <summary>
    ''' Int16 limits Year to -32768..32767; a value such as 40000 does not fit.
    ''' </summary>
    Private _Year As Int16
    Private _Subject_ID As Integer
    ''' <summary>
    ''' Subject_ID and Subject are set independently. Nothing in this class keeps them consistent,
    ''' so Subject may be Nothing while Subject_ID holds a value.
    ''' </summary>
    Private _Subject As Subject
    Private _Language_ID As Integer


    '--- Public Properties -----------------------
    Public Property ID As Integer
        Get
            Return _ID
        End Get
        Set(value As Integer)
            _ID = value
        End Set
    End Property
    Public Property Title As String
        Get
            Return _Title
        End Get
        Set(value As String)
            _Title = value
        End Set
    End Property
    Public Property Year As Int16
        Get
            Return _Year
        End Get
        Set(value As Int16)
            _Year = value
        End Set
    End Property
    Public Property Subject_ID As Integer
        Get
            Return _Subject_ID
        End Get
        Set(value As Integer)
            _Subject_ID = value
        End Set
    End Property
    Public Property Subject As Subject
        Get
            Return _Subject
        End Get
        Set(value As Subject)
            _Subject = value
        End Set
    End Property
    Public ReadOnly Property Subject_MK_Title As String
        Get
            ' With no Subject object attached, this returns a lightning symbol followed by U+FE0E.
            ' That Unicode variation selector asks for text rather than emoji rendering, so the
            ' placeholder shows as a plain glyph.
            Return If(Subject Is Nothing, "⚡" & ChrW(&HFE0E), Subject.MK_Title)
        End Get
    End Property
    Public Property Language_ID As Integer
        Get
            Return _Language_ID
        End Get
        Set(value As Integer)
            _Language_ID = value
        End Set
    End Property

End Class

Public Class Book_Requests
    Private _List As List(Of Book_Transfer) = New List(Of Book_Transfer)
    Public Property List As List(Of Book_Transfer)
        Get
            Return _List
        End Get
        Set(ByVal value As List(Of Book_Transfer))
            _List = value
        End Set
    End Property
    Public Function Register_Transfer(Username As String, Password As String, Transfer As Book_Transfer) As WebResponseMessage

        Dim url As String = "https://library.example/almanac/register_book_transfer.php"

        ' Each field goes through Uri.EscapeDataString, so an & or = inside the password or the
        ' JSON cannot split the form into extra fields. The transfer is first serialized to JSON
        ' by Newtonsoft.
        Dim postData As String = $"user={Uri.EscapeDataString(Username)}&pass={Uri.EscapeDataString(Password)}&transfer_data={ Uri.EscapeDataString(JsonConvert.SerializeObject(Transfer))}"

        Dim result As WebResponseMessage

        ' Create a request object
        Dim request As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
        request.Method = "POST"
        request.ContentType = "application/x-www-form-urlencoded"

        ' Write post data to the request stream
        Dim dataBytes As Byte() = Encoding.UTF8.GetBytes(postData)
        ' ContentLength must be the UTF-8 byte count, not the character count: a title containing
        ' ü counts one character but two bytes. It must be set before GetRequestStream is called.
        request.ContentLength = dataBytes.Length

        Using stream As Stream = request.GetRequestStream()
            stream.Write(dataBytes, 0, dataBytes.Length)
        End Using

        ' Get the response
        Dim response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
        Using reader As New StreamReader(response.GetResponseStream())
            Dim responseText As String = reader.ReadToEnd()
            ' The reply body must be JSON matching WebResponseMessage; a body that is not JSON
            ' makes DeserializeObject throw.
            result = JsonConvert.DeserializeObject(Of WebResponseMessage)(responseText)
        End Using

        Return result
    End Function

End Class

Public Class Book_Transfers
    Private _List As List(Of Book_Transfer) = New List(Of Book_Transfer)
    Public Property List As List(Of Book_Transfer)
        Get
            Return _List
        End Get
        Set(ByVal value As List(Of Book_Transfer))
            _List = value
        End Set
    End Property
    ''' <summary>
    ''' Sends the same request as Book_Requests.Register_Transfer, to the same endpoint with the
    ''' same field names.
    ''' </summary>
    Public Function Register_Transfer(Username As String, Password As String, Transfer As Book_Transfer) As WebResponseMessage

        Dim url As String = "https://library.example/almanac/register_book_transfer.php"

        Dim postData As String = $"user={Uri.EscapeDataString(Username)}&pass={Uri.EscapeDataString(Password)}&transfer_data={ Uri.EscapeDataString(JsonConvert.SerializeObject(Transfer))}"

        Dim result As WebResponseMessage

        ' Create a request object
        Dim request As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
        request.Method = "POST"
        request.ContentType = "application/x-www-form-urlencoded"

        ' Write post data to the request stream
        Dim dataBytes As Byte() = Encoding.UTF8.GetBytes(postData)
        request.ContentLength = dataBytes.Length

        Using stream As Stream = request.GetRequestStream()
            stream.Write(dataBytes, 0, dataBytes.Length)
        End Using

        ' Get the response
        Dim response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
        Using reader As New StreamReader(response.GetResponseStream())
            Dim responseText As String = reader.ReadToEnd()
            result = JsonConvert.DeserializeObject(Of WebResponseMessage)(responseText)
        End Using

        Return result
    End Function

End Class
