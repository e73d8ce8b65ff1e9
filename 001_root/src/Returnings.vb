''' <summary>
''' Holds the filter criteria for returned documents, including client, creator, archiver, created
''' and archived date ranges and PC name, together with the document list they select. List() calls
''' the full Read overload with reload set to True and the current public filter fields, but only
''' while Loaded is false, and then returns _List. Filter fields must therefore be set before the
''' first List() call. Both constructors default the created range to the current year so far.
''' </summary>
Public Class Returnings

    Friend XX As Company
    Public Property _List As New List(Of DocumentX)
    Private Loaded As Boolean

    Public _Client As Client
    Public _CreatedBy As User
    Public _ArchivedBy As User
    Public _Created_From_Date As Date
    Public _Created_To_Date As Date
    Public _Archived_From_Date As Date
    Public _Archived_To_Date As Date
    Public _FromPCName As String
    Private Suffix As String = ""

    Public Sub New(Company As Company)
        XX = Company
        ' For example, a call made in mid-March gives a range from 1 January of the same year up
        ' to the current moment.
        _Created_From_Date = New Date(Date.Now.Year, 1, 1)
        _Created_To_Date = Date.Now
    End Sub

    Public Sub New(Company As Company, Connection As User_Connection, _Prefix As String, _Suffix As String)
        XX = Company
        _Created_From_Date = New Date(Date.Now.Year, 1, 1)
        _Created_To_Date = Date.Now
        ' Only the suffix is kept from this overload's extra arguments.
        Suffix = _Suffix
    End Sub

    ''' <summary>
    ''' -1 is the initial value of both ShowFromClient and ShowFromUser.
    ''' </summary>
    Private _ShowFromClient As Integer = -1
    Public Property ShowFromClient As Integer
        Get
            Return _ShowFromClient
        End Get
        Set(value As Integer)
            _ShowFromClient = value
        End Set
    End Property
    Private _ShowFromUser As Integer = -1
    Public Property ShowFromUser As Integer
        Get
            Return _ShowFromUser
        End Get
        Set(value As Integer)
            _ShowFromUser = value
        End Set
    End Property

    Public Function List() As List(Of DocumentX)

        If Not Loaded Then
            Read(True, _Client, _CreatedBy, _Created_From_Date, _Created_To_Date, _ArchivedBy, _Archived_From_Date, _Archived_To_Date, _FromPCName)
        End If

        Return _List

    End Function

    Public Sub Read(Client As Client, FromDate As Date, ToDate As Date)

    End Sub

    Public Sub Read(Reload As Boolean, Client As Client, CreatedBy As User, Created_From_Date As Date, Created_To_Date As Date, ArchivedBy As User, Archived_From_Date As Date, Archived_To_Date As Date, FromPCName As String)

    End Sub

    Public Function ArtWithingDocs(Bill_Items_ID As Integer)

    End Function

End Class
