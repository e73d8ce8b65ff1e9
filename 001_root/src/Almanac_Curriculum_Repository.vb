''' <summary>
''' Plain data classes for attendance entries, notices, parent messages, absence excuses, curriculum
''' nodes, standards and resources, plus two map classes that pair a curriculum node ID with a
''' standard ID or a resource ID. The classes link to each other only through these integer ID
''' properties, not object references. Dates and timestamps are held as strings, so no parsing or
''' validation happens here. Only the standard and resource classes add behaviour: ToString
''' overrides that build a display label.
''' </summary>
Public Class Almanac_Attendance_Entry
    Public Property ID As Integer
    Public Property Student_ID As Integer
    Public Property Student_Name As String
    Public Property Attendance_Date As String
    Public Property Status As String
    Public Property Note As String
End Class

Public Class Almanac_Notice
    Public Property ID As Integer
    Public Property Target_Type As String
    ''' <summary>
    ''' Target_ID is nullable, so a notice can carry a Target_Type with no ID value.
    ''' </summary>
    Public Property Target_ID As Integer?
    Public Property Title As String
    Public Property Message_Text As String
    Public Property Status As String
    Public Property Created_At As String
End Class

Public Class Almanac_Parent_Message
    Public Property ID As Integer
    ''' <summary>
    ''' Guardian_ID and Student_ID are nullable here, unlike the non-nullable Student_ID on
    ''' attendance entries and absence excuses.
    ''' </summary>
    Public Property Guardian_ID As Integer?
    Public Property Guardian_Name As String
    Public Property Student_ID As Integer?
    Public Property Student_Name As String
    Public Property Sender_Type As String
    Public Property Title As String
    Public Property Message_Text As String
    Public Property Status As String
    Public Property Created_At As String
End Class

Public Class Almanac_Absence_Excuse
    Public Property ID As Integer
    Public Property Student_ID As Integer
    Public Property Student_Name As String
    Public Property Guardian_ID As Integer?
    Public Property Guardian_Name As String
    Public Property Absence_Date As String
    Public Property Reason As String
    Public Property Status As String
    Public Property Review_Note As String
    Public Property Created_At As String
End Class

Public Class Almanac_Curriculum_Node
    Public Property ID As Integer
    Public Property Subject_ID As Integer
    ''' <summary>
    ''' Parent_ID holds another node's ID or Nothing, so nodes can nest with no depth limit enforced
    ''' here.
    ''' </summary>
    Public Property Parent_ID As Integer?
    Public Property Node_Type As String
    Public Property Code As String
    Public Property Title As String
    Public Property Description As String
    Public Property Sequence_No As Integer
End Class

Public Class Almanac_Standard
    Public Property ID As Integer
    Public Property Standard_Set As String
    Public Property Jurisdiction As String
    Public Property Grade_Code As String
    Public Property Subject_Code As String
    Public Property Domain_Code As String
    Public Property Cluster_Code As String
    Public Property Standard_Code As String
    Public Property Title As String
    Public Property Description As String
    Public Property Source_Url As String

    Public Overrides Function ToString() As String
        ' A blank or whitespace-only code falls back to the title alone, for example code "A.1"
        ' with title "Counting" gives "A.1 - Counting", but code " " gives just "Counting"; a
        ' Nothing title returns Nothing.
        If Not String.IsNullOrWhiteSpace(Standard_Code) Then
            Return $"{Standard_Code} - {Title}"
        End If

        Return Title
    End Function
End Class

Public Class Almanac_Curriculum_Standard_Map
    Public Property ID As Integer
    Public Property Curriculum_Node_ID As Integer
    Public Property Standard_ID As Integer
    Public Property Alignment_Type As String
End Class

Public Class Almanac_Curriculum_Resource
    Public Property ID As Integer
    Public Property Resource_Code As String
    Public Property Resource_Type As String
    Public Property Subject_Code As String
    Public Property Grade_Band As String
    Public Property Title As String
    Public Property Provider As String
    Public Property Url As String
    Public Property Description As String
    Public Property License_Note As String

    Public Overrides Function ToString() As String
        ' Same fallback pattern: title "Atlas" with provider "Library" gives "Atlas (Library)",
        ' while a blank provider gives "Atlas".
        If Not String.IsNullOrWhiteSpace(Provider) Then
            Return $"{Title} ({Provider})"
        End If

        Return Title
    End Function
End Class

''' <summary>
''' Pairs a node ID with a resource ID; nothing here prevents duplicate pairs.
''' </summary>
Public Class Almanac_Curriculum_Resource_Map
    Public Property ID As Integer
    Public Property Curriculum_Node_ID As Integer
    Public Property Resource_ID As Integer
    Public Property Relationship_Type As String
End Class
