''' <summary>
''' Keeps a list of Konto_Sema entries and, through the given Accountant, inserts rows into or
''' deletes rows from the server table accountant_schemas, calling Read after each change.
''' </summary>
Public Class Konto_Semi
    Public FX As Accountant
    Public List As List(Of Konto_Sema)
    Public Sub Read(Optional Reload As Boolean = True)

    End Sub

    Public Sub Register(Type As Konto_Sema_Type, Name As String)
        ' Type is sent as its integer value, e.g. type 2 with name Cash gives "(type=2,
        ' name=Cash)".
        Dim Values = "(type=" & CInt(Type) & ", name=" & Name & ")"
        Insert_Into_Table_On_Server(FX.Parent_Connection.User.Username, FX.Parent_Connection.User.Password, FX.Parent_Connection.User.Database, "", "accountant_schemas", Values)
        Read()
    End Sub


    Public Sub Delete_Schema(ID As Integer)
        FX.RunQuery("delete from accountant_schemas where id = " & ID & ";", "", "")
        Read()
    End Sub

    ''' <summary>
    ''' FX must be set here, since Register and Delete_Schema both reach the server through it.
    ''' </summary>
    Public Sub New(Accountant As Accountant)
        List = New List(Of Konto_Sema)
        FX = Accountant
    End Sub
End Class
