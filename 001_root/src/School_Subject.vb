Imports System
Imports System.Collections.Generic

Imports System.Net.Mail

Imports Newtonsoft.Json


''' <summary>
''' Holds a list of school subject records and gives each subject's numeric year and language as
''' display text, with a marker symbol for any value that has no mapping.
''' </summary>
Public Class School_Subjects
    ''' <summary>
    ''' Starts as an empty list, so items can be added right after construction unless the property
    ''' is set to Nothing.
    ''' </summary>
    Public Property List As List(Of School_Subject) = New List(Of School_Subject)
End Class
Public Class School_Subject
    Public Sub New()

    End Sub
    Public Property ID As Integer
    Public Property Code As Integer
    Public Property Title As String
    Public Property Year As Integer
    ''' <summary>
    ''' Maps Year to a Roman numeral counting from 10, so Year 12 shows "III"; any value outside 10
    ''' to 13, including the default 0, shows the marker symbol.
    ''' </summary>
    Public ReadOnly Property YearView As String
        Get
            Select Case Year
                Case 10
                    Return "I"
                Case 11
                    Return "II"
                Case 12
                    Return "III"
                Case 13
                    Return "IV"
                Case Else
                    Return "⚡︎"

            End Select
        End Get
    End Property
    Public Property Author As String
    Public Property Izdaden As Date
    Public Property Language_ID As Integer
    ''' <summary>
    ''' Only Language_ID 1 has a label; every other ID, including 0, shows the marker symbol.
    ''' </summary>
    Public ReadOnly Property LanguageView As String
        Get
            Select Case Language_ID
                Case 1
                    Return "Македонски"
                Case Else
                    Return "⚡︎"
            End Select
        End Get
    End Property
    Public Property Quantity As Integer

End Class
