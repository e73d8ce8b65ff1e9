' Holds a company's list of article variations. Each Article_Variation keeps a reference back to
' the Variations collection it was created with.
Imports Newtonsoft.Json

Public Class Variations
    Friend XX As Company
    ''' <summary>
    ''' List is a public field, so callers add and remove variations on it directly.
    ''' </summary>
    Public List As New List(Of Article_Variation)

    Sub New(Company As Company)
        XX = Company
    End Sub

    Public Sub Read(Optional Reload As Boolean = False)

    End Sub

End Class
Public Class Article_Variation
    Public Sub New(Parent As Variations)
        ParentList = Parent
    End Sub
    Friend ParentList As Variations
    Public Property ID As Integer
    Public Property Article_ID As Integer
    Public Property Title As String
    Public Property Code As String
    Public Property Value As String
    Public Property Quantity As Decimal


    Public Sub Delete()
    End Sub

End Class
