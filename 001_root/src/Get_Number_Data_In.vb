''' <summary>
''' Input naming a database and a document; Count is one unless set.
''' </summary>
Public Class Get_Number_Data_In
    Public Property Database As String
    Public Property Document_Name As String
    Public Property Count As Integer = 1
End Class
