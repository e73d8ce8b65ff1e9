Public Class Account_Connection_External
    Public Property ID As Integer
    Public Property Title As String
    Public Property Server As String
    Public Property Database As String
    Public Property Address As String
    Public Property Status As String
    Public Property User As String
    Public Property Passw As String
End Class
