' Profiles wraps a list of Profile records, each holding an ID, a Name and a Description; the list
' starts empty rather than Nothing.
Imports System
Imports System.Collections.Generic

Imports System.Net.Mail

Imports Newtonsoft.Json


Public Class Profiles
    Public Property List As List(Of Profile) = New List(Of Profile)
End Class
Public Class Profile
    Public Sub New()

    End Sub
    Public Property ID As Integer
    Public Property Name As String
    Public Property Description As String
End Class
