''' <summary>
''' Records of one school read with Almanac_Structure_Data_Out. Display_Name joins the names and
''' drops the gap a missing one leaves, as Almanac_Guardian does.
''' </summary>
Public Class Almanac_Subject
    Public Property ID As Integer
    Public Property Code As String
    Public Property Title As String
End Class

Public Class Almanac_Student
    Public Property ID As Integer
    Public Property Number As String
    Public Property First_Name As String
    Public Property Middle_Name As String
    Public Property Last_Name As String
    Public Property Birth_Date As String
    Public Property Gender As String
    Public Property Email As String
    Public Property Phone As String
    Public Property Address As String
    Public Property City As String
    ''' <summary>
    ''' Nullable, so a student can have no class ID at all. Nothing in this class keeps Class_Name
    ''' in step with it.
    ''' </summary>
    Public Property Class_ID As Integer?
    Public Property Class_Name As String

    Public ReadOnly Property Display_Name As String
        Get
            ' Blank and whitespace-only parts are dropped before joining, so no double spaces
            ' appear. For example, "Ana", Nothing and "Petrova" give "Ana Petrova", and three
            ' blank parts give an empty string.
            Return String.Join(" ", {First_Name, Middle_Name, Last_Name}.Where(Function(part) Not String.IsNullOrWhiteSpace(part)))
        End Get
    End Property
End Class

Public Class Almanac_Staff
    Public Property ID As Integer
    Public Property Number As String
    Public Property First_Name As String
    Public Property Last_Name As String
    Public Property Role_Title As String
    Public Property Email As String
    Public Property Phone As String

    Public ReadOnly Property Display_Name As String
        Get
            ' Trim only clears the outer ends. A missing first or last name leaves no stray space,
            ' but spaces inside the text are kept, so "Ana " and "Ivanova" give "Ana  Ivanova"
            ' with two spaces.
            Return $"{First_Name} {Last_Name}".Trim()
        End Get
    End Property
End Class

Public Class Almanac_Event
    Public Property Title As String
    Public Property Event_Date As String
    Public Property Start_Time As String
    Public Property Location As String
    Public Property Description As String
End Class

Public Class Almanac_Document
    Public Property ID As Integer
    Public Property Title As String
    Public Property Category As String
    Public Property File_Name As String
    Public Property Archived As Boolean
End Class

Public Class Almanac_Curriculum_Import_Item
End Class
