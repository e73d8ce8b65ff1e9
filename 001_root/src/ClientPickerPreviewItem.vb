''' <summary>
''' Holds one client's display strings for a picker preview, each defaulting to empty, plus the
''' Client object it was built from.
''' </summary>
Public Class ClientPickerPreviewItem
    Public Property Id As String = String.Empty
    Public Property Client As String = String.Empty
    Public Property Phone As String = String.Empty
    Public Property Address As String = String.Empty
    Public Property City As String = String.Empty
    Public Property SourceClient As Client
End Class
