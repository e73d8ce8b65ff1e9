''' <summary>
''' Keeps waiter records in memory, both as a list deserialized from JSON returned by
''' XX.Parent_Connection.Get_Records and as a DataTable from a plain select. Items and DataTable
''' call Read whenever Loaded is false, and AddNew calls it after inserting. Passwords are only
''' stored or compared as SHA-256 hashes computed in SQL, and text values are escaped with SqlText
''' before being placed in queries. Each Waiter gets XX assigned after deserialization, because
''' ChangePassword and WaiterRights go through it.
''' </summary>
Public Class Waiters
    Private XX As SyneNo
    Property List As New List(Of Waiter)
    Property _DataTable As DataTable

    Private Loaded As Boolean
    Public Sub New(Company As Company)
        XX = Company
    End Sub

    ''' <summary>
    ''' Nothing becomes an empty string, so Nothing is stored as '' rather than NULL.
    ''' </summary>
    Friend Shared Function SqlText(value As String) As String
        If value Is Nothing Then Return ""
        Return MySql.Data.MySqlClient.MySqlHelper.EscapeString(value)
    End Function

    Function Items() As List(Of Waiter)
        If Not Loaded Then Read(True)
        Return List
    End Function

    Function DataTable() As DataTable
        If Not Loaded Then Read(True)
        Return _DataTable
    End Function

    ''' <summary>
    ''' Both the list and the table are replaced together. If the JSON gives Nothing, the list stays
    ''' Nothing and the loop is skipped.
    ''' </summary>
    Sub Read(Reload As Boolean)
        If Not Loaded Or Reload Then
            Me.List = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of Waiter))(XX.Parent_Connection.Get_Records("waiters", "", "", ""))
            If Me.List IsNot Nothing Then
                For Each W In Me.List
                    W.XX = XX
                Next
            End If
            _DataTable = XX.GetRecords("select * from waiters")
        End If
    End Sub

    ''' <summary>
    ''' The password is hashed by sha2(...,256) in the statement itself. Read(True) afterwards puts
    ''' the new row into List and _DataTable.
    ''' </summary>
    Sub AddNew(Name As String, Surname As String, Phone As String, Username As String, Password As String)
        Me.XX.RunQuery("insert into waiters (name, surname, phone, user, passw) values ('" & SqlText(Name) & "', '" & SqlText(Surname) & "', '" & SqlText(Phone) & "', '" & SqlText(Username) & "', sha2('" & SqlText(Password) & "', 256)); ", "", "")
        Read(True)
    End Sub

    Sub Filter(Data As String)

    End Sub

    ''' <summary>
    ''' Uses an exact count of 1, so two rows with the same user give False, the same as none.
    ''' </summary>
    Function Waiter_Exsist(value As String) As Boolean
        Return Me.XX.GetRecords("select id from waiters where user = '" & SqlText(value) & "'").Rows.Count = 1
    End Function

    ''' <summary>
    ''' List and _DataTable are not reloaded here, so they still hold the deleted row until the next
    ''' Read.
    ''' </summary>
    Sub DeleteWaiter(ID As Integer)
        Me.XX.RunQuery("delete from waiters where id = " & ID, "", "")
    End Sub

    Function GetWaiterByPass(Password As String) As Waiter

        ' Matches on the stored hash. If several waiters share a password, the first returned row
        ' wins, and no match returns Nothing.
        Dim L = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of Waiter))(XX.Parent_Connection.Get_Records("waiters", "passw = sha2('" & SqlText(Password) & "', 256)", "", ""))
        If L.Count > 0 Then
            L(0).XX = XX
            Return L(0)
        Else
            Return Nothing
        End If
    End Function

End Class

Public Class Waiter_Login_Res

    Dim W As Waiter

End Class

Public Class Waiter
    Friend XX As SyneNo

    Public Sub New(Company As SyneNo)
        XX = Company
    End Sub

    Property ID As Integer
    ''' <summary>
    ''' The JSON names map the snake_case column names onto these properties.
    ''' </summary>
    <Newtonsoft.Json.JsonProperty("connection_id")> Property Connection_ID As Integer
    Property Name As String
    Property Surname As String
    <Newtonsoft.Json.JsonProperty("user")> Property Username As String
    Property Phone As String

    ReadOnly Property DisplayName As String
        Get
            Return Name & " " & Surname
        End Get
    End Property

    Property Rights As WaiterRights

    Public Property IsWaiterConnected As Boolean

    <Newtonsoft.Json.JsonProperty("language_id")> Property Language_ID As Integer

    Public Sub ChangePassword(NewPassword As String)

        ' Every character is checked before the update runs, so one bad character leaves the
        ' stored password unchanged. An empty password passes this check.
        For Each C In NewPassword
            If Not DozvoleniKarakteriPassword.Contains(C) Then
                Throw New Exception("The content have a forbiden characters")
            End If
        Next

        Me.XX.RunQuery("update waiters set passw = sha2('" & Waiters.SqlText(NewPassword) & "', 256) where id = " & ID, "", "")

    End Sub


End Class

Public Class WaiterRights
    Dim WT As Waiter

    Public Sub New(Waiter As Waiter)
        WT = Waiter
    End Sub

    Property AccesArticles As Boolean
    Property CreateArticles As Boolean
    Property DeleteArticles As Boolean
    Property ArchiveArticles As Boolean
    Property EditArticles As Boolean

    <ComponentModel.Category("Articles")>
    Property ViewIncomingPrice As Boolean
        Get
            ' The setting key is built from the waiter ID, e.g. ID 7 gives "waiter 7 right: view
            ' incoming price". It defaults to False, and the setter stores "True" or "False".
            Return WT.XX.GetSettings("waiter " & WT.ID & " right: view incoming price", False)
        End Get
        Set(value As Boolean)
            WT.XX.SaveSettings("waiter " & WT.ID & " right: view incoming price", CStr(value))
        End Set
    End Property

    Property AccesClients As Boolean
    Property CreateClients As Boolean
    Property DeleteClients As Boolean
    Property ArchiveClients As Boolean
    Property EditClients As Boolean

    <ComponentModel.Category("Other")>
    ReadOnly Property CheckCash As Boolean
        Get
            Return WT.XX.GetSettings("waiter " & WT.ID & " right: check cash", False)
        End Get
    End Property


End Class
