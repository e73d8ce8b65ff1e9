''' <summary>
''' School holds one school's identity, database name, place and numeric Type, with a
''' Teaching_Languages instance created up front; Schools wraps a list of School that starts empty.
''' Type_Name turns Type into a label: values 1 to 4 give Macedonian words for kindergarten,
''' primary, secondary and faculty, and any other value, including the default 0, gives "⚡︎".
''' </summary>
Public Class School
    Public Year As Integer
    Public Property ID As String
    Public Property GUID As String
    Public Property Name As String
    Public Property Database As String

    Public Property Place_ID As Integer
    Public Property Place_Name As String
    Public Property Place As String
    Public Property Type As Integer
    Public ReadOnly Property Type_Name As String
        Get
            Select Case Type
                Case 1
                    Return "Градинка"
                Case 2
                    Return "Основно"
                Case 3
                    Return "Средно"
                Case 4
                    Return "Факултет"
                Case Else
                    Return "⚡︎"

            End Select
        End Get
    End Property
    Private _ConnectedUser As User = New User

    Public Property Teaching_Languages As Teaching_Languages = New Teaching_Languages
    Public Property Class_Students As Class_Students
    Public Sub New()

    End Sub

    Public Sub Register_Student(S As Student)

    End Sub

    Public Sub Register_Student_In_Class(Class_ID As Integer, Student_ID As Integer, ByRef ID As Integer)

    End Sub

End Class
Public Class Schools
    Public Property List As List(Of School) = New List(Of School)

End Class
