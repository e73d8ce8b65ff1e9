''' <summary>
''' Input holding a database name and an optional From_Date that may be Nothing.
''' </summary>
Public Class Uncensused_Quantities_In
    Public Property Database As String
    Public Property From_Date As Date?
End Class
