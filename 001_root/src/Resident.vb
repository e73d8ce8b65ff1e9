' Represents one resident tied to a Managed_Object. That object's Parent_Connection supplies the
' user, database and server address for every update, so the constructor must receive a parent
' before any change method runs. ChangeStatus and Change_Value build an update request for the
' residents row with this ID and send it through Get_Data. They change the in-memory value only
' when the response reports success, which keeps the object in step with the stored row.
Imports Newtonsoft.Json

Public Class Resident
    Public Parent_Object As Managed_Object
    Public Sub New(ManagedObject As Managed_Object)
        Parent_Object = ManagedObject
    End Sub
    Public Property ID As Integer
    Public Property Name As String
    Public Property Surname As String
    Public Property PID As String
    Public Property Phone As String
    Public Property Object_ID As Integer
    <JsonConverter(GetType(BooleanJsonConverter))>
    Public Property Archived As Boolean
    Public Property Address As String = ""
    Public Property House_Number As String
    ''' <summary>
    ''' Payments_Count and Payments_Amount are declared without a type, so they hold Object values.
    ''' </summary>
    Public Property Payments_Count
    Public Property Payments_Amount
    Public Property M2 As Short?
    Public Property M2_Price As Decimal?
    Public ReadOnly Property Display_Name As String
        Get
            Return $"{Name} {Surname}"
        End Get
    End Property
    Public Sub ChangeStatus()

        ' Sends the inverse of the current flag as an integer. When Archived is False it writes 1,
        ' and when it is True it writes 0.
        Dim Update_Columns = New List(Of Insert_Pair) From {New Insert_Pair("archived", If(Archived = False, 1, 0))}

        Dim Result_Data_In = New Data_In(Parent_Object.Parent_Connection.User, Operation_Type.Update) With {
            .Update_Data = New Update_Data With {
                .Database = Parent_Object.Parent_Connection.Database(),
                .Tables = New List(Of String) From {"residents"},
                .Columns = Update_Columns,
                .ID = ID
            }
        }

        Dim Response = Get_Data(Result_Data_In, Parent_Object.Parent_Connection.Server_Address)
        If Response.Success = True Then
            ' Flipping only after success means a failed request leaves the local flag matching
            ' the server.
            Archived = Not Archived
        End If
    End Sub
    Public Function GetPayments(FromDate As Date, ToDate As Date)

    End Function
    Public Sub Change_Value(Column As String, Value As Object)

        ' The column name is passed to the update exactly as the caller gives it.
        Dim Update_Columns = New List(Of Insert_Pair) From {New Insert_Pair(Column, Value)}

        Dim Result_Data_In = New Data_In(Parent_Object.Parent_Connection.User, Operation_Type.Update) With {
            .Update_Data = New Update_Data With {
                .Database = Parent_Object.Parent_Connection.Database(),
                .Tables = New List(Of String) From {"residents"},
                .Columns = Update_Columns,
                .ID = ID
            }
        }

        If Get_Data(Result_Data_In, Parent_Object.Parent_Connection.Server_Address).Success = True Then
            ' Only these five columns are mirrored locally, and they are matched
            ' case-insensitively. Any other column, such as m2, is updated on the server while the
            ' property in memory keeps its old value.
            Select Case Column.ToLower
                Case "name"
                    Name = Value.ToString
                Case "surname"
                    Surname = Value.ToString
                Case "pid"
                    PID = Value.ToString
                Case "phone"
                    Phone = Value.ToString
                Case "house_number"
                    House_Number = Value.ToString
            End Select
        End If
    End Sub
End Class
