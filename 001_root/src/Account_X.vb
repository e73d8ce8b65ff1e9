Public Class Account_X
    Public Property Number As String
    Public Property Sub_Type As SubAccountType
    Public Property Name As String
End Class
