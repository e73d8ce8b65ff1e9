''' <summary>
''' Names a database, a source table and a target table.
''' </summary>
Public Class Create_Table_Data

    Public Property Database As String
    Public Property Source_Table As String
    Public Property Target_Table As String

End Class
