' Students wraps a list of Student records that starts empty, with a default indexer so
' students(0) reads or replaces List(0). An index outside 0 to Count - 1 throws
' ArgumentOutOfRangeException. Student holds identity, document and address fields.
Imports System
Imports System.Collections.Generic

Imports System.Net.Mail

Imports Newtonsoft.Json


Public Class Students
    Public Property List As List(Of Student) = New List(Of Student)
    Default Public Property Item(index As Integer) As Student
        Get
            Return List(index)
        End Get
        Set(value As Student)
            List(index) = value
        End Set
    End Property

End Class
Public Class Student

    Public Sub New()

    End Sub
    Public Property ID As Integer
    Public Property Name As String
    Public Property Surname As String
    Public Property Fathers_Name As String
    Public Property PID As String
    Public Property Passport_Number As String
    Public Property Address As String
    Public Property House_Number As String
    Public Property City As String
    Public Property Postal_Code As String
    Public Property Country As String
    ''' <summary>
    ''' This is nullable, so a missing birth date stays Nothing instead of taking a default Date.
    ''' </summary>
    Public Property BirthDay As Date?

    Public Function Update() As Boolean


    End Function

End Class
