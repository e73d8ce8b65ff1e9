''' <summary>
''' Two identical input shapes, each pairing a database name with an article ID.
''' </summary>
Public Class Article_History_By_Year_Data_In
    Public Property Database As String
    Public Property Article_ID As Integer
End Class
Public Class Article_History_Details_Data_In
    Public Property Database As String
    Public Property Article_ID As Integer
End Class
