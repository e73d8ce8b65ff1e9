''' <summary>
''' Plain data holder pairing an identifier and name with a Cities collection.
''' </summary>
Public Class Country
    Public Property ID As String
    Public Property Name As String
    Public Property Cities As Cities
    Public Property Deviz As String
End Class
