''' <summary>
''' Holds foreign currencies in memory, loaded as JSON from foreign_currencies records. RegisterItem
''' sends an insert through Get_Data, reloads on success and throws the server message on failure.
''' Filter builds a search expression over the loaded rows.
''' </summary>
Public Class Currencies
    Private XX As Company
    Sub New(Company As Company)
        XX = Company
    End Sub
    Private Loaded As Boolean
    ''' <summary>
    ''' Shared, so every Currencies instance sees the same home currency.
    ''' </summary>
    Public Shared HomeCurrency As Currency = New CountryRules.DefaultCurrency(CountryCode.Macedonia)
    Public Property List As New List(Of Currency)
    Public Sub Read(Reload As Boolean)
        ' Fetches only when forced or when the list is empty.
        If Reload OrElse List.Count <= 0 Then
            Dim str = XX.Parent_Connection.Get_Records("foreign_currencies", "", "", "")
            List = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of Currency))(str)
        End If
    End Sub
    Public Sub AddItem(Item As Currency)
        ' Changes only the in-memory list; nothing reaches the server, and the next forced Read
        ' drops it.
        List.Add(Item)
    End Sub
    Public Sub RegisterItem(Name As String, Description As String, Rate As Decimal)
        Dim lst = New List(Of Insert_Pair)
        lst.Add(New Insert_Pair("name", Name))
        lst.Add(New Insert_Pair("description", Description))
        lst.Add(New Insert_Pair("rate", Rate))
        Dim cmd = New Insert_Data With
            {
                .Database = XX.Parent_Connection.Database,
                .Table = "foreign_currencies",
                .List = lst
            }
        Dim A = Get_Data(New Data_In(XX.Parent_Connection.User, Operation_Type.Insert) With {.Insert_Data = cmd}, XX.Parent_Connection.Server_Address)
        If A.Success Then
            Read(True)
        Else
            Throw New Exception(A.Message)
        End If
    End Sub
    Public Sub DeleteItem(ID As Integer)
        Read(True)
    End Sub
    ''' <summary>
    ''' Returns DataColumn filter-expression syntax, not SQL. With no column, Data "ab" gives name
    ''' like '*ab*' or description like '*ab*' or convert(id, 'System.String') = 'ab'.
    ''' </summary>
    Public Function Filter(ByVal Data As String, Optional SpecificColumn As String = "") As String
        Dim rez As String
        If SpecificColumn <> "" Then
            rez = SpecificColumn & " like '*" & EscapeLike(Data) & "*'"
        Else
            ' The id comparison uses =, so it needs only quote doubling, not wildcard escaping.
            rez = "name like '*" & EscapeLike(Data) & "*' or description like '*" & EscapeLike(Data) & "*' or convert(id, 'System.String') = '" & If(Data, "").Replace("'", "''") & "'"
        End If
        Return rez
    End Function
    ''' <summary>
    ''' Brackets *, %, [ and ] so they match literally inside a LIKE pattern, and doubles quotes;
    ''' 50%'s becomes 50[%]''s.
    ''' </summary>
    Private Shared Function EscapeLike(value As String) As String
        If value Is Nothing Then Return ""
        Dim sb As New System.Text.StringBuilder()
        For Each c As Char In value
            Select Case c
                Case "*"c, "%"c, "["c, "]"c
                    sb.Append("[").Append(c).Append("]")
                Case "'"c
                    sb.Append("''")
                Case Else
                    sb.Append(c)
            End Select
        Next
        Return sb.ToString()
    End Function
End Class
