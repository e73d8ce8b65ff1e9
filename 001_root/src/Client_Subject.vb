' Manages client subjects, which are records with a type and fifteen free-text arguments whose
' meaning depends on the type. Client_Subjects loads all rows into List and attaches the Company
' in XX to each one. Register inserts a new subject with escaped values and appends it to List.
' Client_Subject turns its type and arguments into labels and resolves its client's display name.
Imports MySql.Data.MySqlClient
Imports Newtonsoft.Json
Public Class Client_Subjects
    Public Property XX As Company

    Public Property List As List(Of Client_Subject)

    Public Sub New(Company As Company)
        XX = Company
        List = New List(Of Client_Subject)
    End Sub
    Public Sub Read(Reload As Boolean)
        ' Reloads when asked, or when List is Nothing or empty.
        If Reload OrElse List Is Nothing OrElse List.Count <= 0 Then
            List = JsonConvert.DeserializeObject(Of List(Of Client_Subject))(XX.Parent_Connection.Get_Records("client_subjects", "", "", ""))
            For Each Client_Subject In List
                Client_Subject.XX = XX
            Next
        End If
    End Sub
    ''' <summary>
    ''' Writes one row and then appends the same object to List, so callers see it without a reload.
    ''' </summary>
    Public Sub Register(Subject As Client_Subject)
        ' A Nothing subject is ignored without error.
        If Subject Is Nothing Then Exit Sub

        If List Is Nothing Then List = New List(Of Client_Subject)

        ' Type is stored as its integer value, and each argument goes through Sql_Text inside
        ' single quotes, so a Nothing argument is stored as an empty string.
        XX.RunQuery("insert into client_subjects (client_id, type, argument_01, argument_02, argument_03, argument_04, argument_05, argument_06, argument_07, argument_08, argument_09, argument_10, argument_11, argument_12, argument_13, argument_14, argument_15) values (" & CStr(Subject.Client_ID) & ", " & CStr(CInt(Subject.Type)) & ", '" & Sql_Text(Subject.Argument_01) & "', '" & Sql_Text(Subject.Argument_02) & "', '" & Sql_Text(Subject.Argument_03) & "', '" & Sql_Text(Subject.Argument_04) & "', '" & Sql_Text(Subject.Argument_05) & "', '" & Sql_Text(Subject.Argument_06) & "', '" & Sql_Text(Subject.Argument_07) & "', '" & Sql_Text(Subject.Argument_08) & "', '" & Sql_Text(Subject.Argument_09) & "', '" & Sql_Text(Subject.Argument_10) & "', '" & Sql_Text(Subject.Argument_11) & "', '" & Sql_Text(Subject.Argument_12) & "', '" & Sql_Text(Subject.Argument_13) & "', '" & Sql_Text(Subject.Argument_14) & "', '" & Sql_Text(Subject.Argument_15) & "')", "", "")

        ' The insert does not set Subject.ID or Subject.XX, so the list entry keeps whatever
        ' values the caller gave them.
        List.Add(Subject)
    End Sub

    Private Shared Function Sql_Text(Value As String) As String
        If Value Is Nothing Then Return String.Empty
        ' Escapes quote and backslash characters so the value can sit inside a quoted literal, so
        ' "it's" keeps its apostrophe as data.
        Return MySqlHelper.EscapeString(Value)
    End Function

End Class
Public Class Client_Subject
    ''' <summary>
    ''' Set by Client_Subjects.Read. Client_Name needs both this and XX.Clients to be non-Nothing.
    ''' </summary>
    Friend XX As Company

    Public Property ID As Integer
    Public Property Client_ID As Integer
    Public Property Type As Client_Subject_Type
    Public Property Argument_01 As String
    Public Property Argument_02 As String
    Public Property Argument_03 As String
    Public Property Argument_04 As String
    Public Property Argument_05 As String
    Public Property Argument_06 As String
    Public Property Argument_07 As String
    Public Property Argument_08 As String
    Public Property Argument_09 As String
    Public Property Argument_10 As String
    Public Property Argument_11 As String
    Public Property Argument_12 As String
    Public Property Argument_13 As String
    Public Property Argument_14 As String
    Public Property Argument_15 As String

    Public ReadOnly Property Type_Name As String
        Get
            ' Any type outside the three known values gets a fixed unknown-type label.
            Select Case Type
                Case Client_Subject_Type.Building
                    Return "Градежен објект"
                Case Client_Subject_Type.Vehicle
                    Return "Возило"
                Case Client_Subject_Type.Equipment
                    Return "Опрема"
                Case Else
                    Return "Непознат тип"
            End Select
        End Get
    End Property
    Public ReadOnly Property Display_Name As String
        Get
            Select Case Type
                Case Client_Subject_Type.Building
                    Return Argument_01
                Case Client_Subject_Type.Vehicle
                    ' Joins arguments 1, 2 and 5 with single spaces, so "A", "B" and "C" give "A B
                    ' C". A Nothing argument leaves an empty slot between the spaces.
                    Return Argument_01 & " " & Argument_02 & " " & Argument_05
                Case Client_Subject_Type.Equipment
                    Return Argument_01
                Case Else
                    Return "Непознат објект"
            End Select
        End Get
    End Property
    Public ReadOnly Property Client_Name As String
        Get
            ' Read(False) loads clients only if the list is empty, and an unknown Client_ID gives
            ' a fixed unknown-client label.
            XX.Clients.Read(False)
            Dim Client As Client = XX.Clients.List.Find(Function(c) c.ID = Client_ID)
            If Client IsNot Nothing Then
                Return Client.Display_Name
            Else
                Return "Непознат клиент"
            End If
        End Get
    End Property

End Class
