' Loads the rows of the my_settings table with section 'system' from the connection's database and
' turns them into System_Setting objects. Read sends one ReadData request and parses the first
' returned table's JSON through ParseSettingsJson. It then takes Short_Name from the key
' "short_name" or "short name". When the reply is not successful, List and Short_Name are left as
' they were.
Imports System.Windows
Imports Newtonsoft.Json.Linq

Public Class System_Settings
    Private Parent_Connection As User_Connection
    Public Property GUID As String
    Public Property Short_Name As String
    Public Property Expire_Date As Date
    Sub New(Connection As User_Connection)
        Parent_Connection = Connection
    End Sub
    Public Property List As New List(Of System_Setting)

    Public Sub Read()
        Dim data_in As New Data_In(Parent_Connection.User, Operation_Type.ReadData) With {
            .Tables_To_Read = New List(Of Table_To_Read) From {
                New Table_To_Read() With {.Database_Name = Parent_Connection.Database, .Table_Name = "my_settings", .Filter = "section='system'"}
            }
        }

        Dim dataout = Get_Data(data_in, Parent_Connection.Server_Address)
        If dataout.Success Then
            Me.List = ParseSettingsJson(dataout.Tables_Data(0).Data.ToString())
            If Me.List.Count <> 0 Then
                Try
                    ' Find returns Nothing when neither key is present, and reading Value then
                    ' throws. The exception is swallowed, which leaves Short_Name unchanged.
                    Me.Short_Name = Me.List.Find(Function(x) x.Key0 = "short_name" Or x.Key0 = "short name").Value
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub

    Public Shared Function ParseSettingsJson(json As String) As List(Of System_Setting)
        If String.IsNullOrWhiteSpace(json) Then
            Return New List(Of System_Setting)()
        End If

        ' Parse JSON with Newtonsoft.Json
        Dim arr As JArray = JArray.Parse(json)
        For Each item In arr
            Dim obj As JObject = TryCast(item, JObject)
            If obj IsNot Nothing Then
                Dim v As JToken = obj("value")
                ' Normalize null, numbers, booleans, etc. to string
                If v Is Nothing OrElse v.Type = JTokenType.Null Then
                    ' Each value is turned into a string so that ToObject can fill the String
                    ' property Value. A null or missing value becomes "", and a number such as 5
                    ' becomes "5". An object or array becomes its compact JSON text.
                    obj("value") = ""
                ElseIf v.Type <> JTokenType.String Then
                    obj("value") = v.ToString(Newtonsoft.Json.Formatting.None)
                End If
            End If
        Next
        Return arr.ToObject(Of List(Of System_Setting))()
    End Function
End Class

Public Class System_Setting
    Public Property ID As Integer
    Public Property Section As String
    Public Property Key0 As String
    Public Property Value As String
    Public Property Created As Date
    Public Property Last_Update As Date?
End Class
