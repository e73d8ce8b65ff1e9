' Subjects wraps a list of Subject records that starts empty, each record holding an ID plus
' MK_Title, TR_Title and AL_Title.
Imports System
Imports System.Collections.Generic

Imports System.Net.Mail

Imports Newtonsoft.Json
Public Class Subjects
    Public Property List As List(Of Subject) = New List(Of Subject)
End Class
Public Class Subject
    Public Sub New()

    End Sub
    Public Property ID As Integer
    Public Property MK_Title As String
    Public Property TR_Title As String
    Public Property AL_Title As String
End Class
