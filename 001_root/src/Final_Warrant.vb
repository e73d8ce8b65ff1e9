''' <summary>
''' Loads final warrants as JSON and exposes them by index. Each Final_Warrant carries a year's
''' incoming and outgoing totals with two derived differences. Internal logins read a table whose
''' name carries a per-user prefix.
''' </summary>
Public Class Final_Warrants
    Dim Parent_Connection As User_Connection
    Public Sub New(Connection As User_Connection)
        Parent_Connection = Connection
    End Sub
    Public Property List As New List(Of Final_Warrant)
    Public ReadOnly Property Item(index As Integer) As Final_Warrant
        Get
            ' Throws for an index outside the list.
            Return List(index)
        End Get
    End Property
    Public Sub Read(Reload As Boolean)
        If Reload Or List.Count = 0 Then
            Dim pre = ""
            If Parent_Connection.Company.Login_Type.IsInternal Then
                ' Internal_ID 7 gives the table name zz_0007_warrants.
                pre = "zz_" & Parent_Connection.Internal_ID.ToString("0000") & "_"
            End If
            Dim warrants = pre & "warrants"
            Dim str As String = Parent_Connection.Get_Records(warrants, "", "", "")
            List = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of Final_Warrant))(str)
        End If
    End Sub
End Class
Public Class Final_Warrant
    Public Property ID As Integer
    Public Property UID As Integer
    Public Property Year As Integer
    Public Property Outgoing As Decimal

    Public Property Incoming As Decimal
    ''' <summary>
    ''' A zero difference returns DBNull.Value, so balanced years come out empty; 100 in and 40 out
    ''' gives 60, while 40 in and 100 out gives -60.
    ''' </summary>
    Public ReadOnly Property Difference As Object
        Get
            Dim dif = Incoming - Outgoing
            If dif <> 0 Then
                Return dif
            Else
                Return DBNull.Value
            End If
        End Get
    End Property
    ''' <summary>
    ''' No absolute value is taken: it is the same signed difference, and zero stays zero.
    ''' </summary>
    Public ReadOnly Property Difference_Abs As Object
        Get
            Return Incoming - Outgoing
        End Get
    End Property
    Public Property Note As String
End Class
