''' <summary>
''' Input holding a database name, an ID and a prefix.
''' </summary>
Public Class Get_Client_States_Data_In
    Public Property Database As String
    Public Property ID As Integer
    Public Property Prefix As String
End Class
