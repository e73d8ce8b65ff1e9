Imports MySql.Data.MySqlClient
Imports Newtonsoft.Json
Imports System.Data.Common
Imports System.Text.Json
Imports System.Text.Json.Serialization

Public Class Almanac_Curriculum_Version
    ' Represents a row from the Almanac_Curriculum_Version table.
    ' Defines which imported catalog version is the default one used by the UI.
    Public Property ID As Integer
    Public Property Catalog_Code As String
    Public Property Version_Code As String
    Public Property Title As String
    Public Property Jurisdiction As String
    Public Property Grade_Band As String
    Public Property Subject_Code As String
    Public Property Locale As String
    Public Property Effective_From As String
    Public Property Source_Url As String
    Public Property Status As String
    ''' <summary>
    ''' Nothing here stops several versions from being marked as the default at once.
    ''' </summary>
    Public Property Is_Default As Boolean
End Class

Public Class Almanac_Curriculum_Translation
    ' Represents a translated field-set for a versioned curriculum entity
    ' or a generic question-bank entity.
    Public Property ID As Integer
    Public Property Entity_Type As String
    Public Property Entity_ID As Integer
    Public Property Locale As String
    Public Property Title As String
    Public Property Description As String
    Public Property Body_JSON As String
    Public Property Source_Locale As String
    Public Property Translation_Status As String
End Class

Public Class Almanac_Curriculum_Question
    ' Represents a row from the Almanac_Curriculum_Question table.
    ' Stores one practice question for a curriculum node.
    Public Property ID As Integer
    Public Property Curriculum_Node_ID As Integer
    Public Property Question_Text As String
    Public Property Answer_Key As String
    Public Property Choices_JSON As String
    Public Property Explanation As String
    Public Property Difficulty As Integer
    Public Property Locale As String

    ''' <summary>
    ''' Lists and combo boxes that show the object without a template display this text.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Question_Text
    End Function
End Class

Public Class Almanac_Practice_State
    ' Represents a row from the Almanac_Practice_State table.
    ' Stores the persistent SmartScore and proficiency metadata.
    Public Property ID As Integer
    Public Property Student_ID As Integer
    Public Property Curriculum_Node_ID As Integer
    Public Property Smart_Score As Integer
    Public Property Proficiency_Level As String
    ''' <summary>
    ''' Attempts, Correct_Count and Wrong_Count are stored separately, so nothing here keeps
    ''' Attempts equal to their sum.
    ''' </summary>
    Public Property Attempts As Integer
    Public Property Correct_Count As Integer
    Public Property Wrong_Count As Integer
    Public Property Streak As Integer
    ''' <summary>
    ''' Nothing until a value is assigned.
    ''' </summary>
    Public Property Last_Question_ID As Integer?
    ''' <summary>
    ''' Timestamps and dates are held as text, so no format is checked here, and comparing them as
    ''' strings sorts by characters, not by time.
    ''' </summary>
    Public Property Last_Attempt_At As String
End Class

Public Class Almanac_Practice_Attempt
    ' Represents a row from the Almanac_Practice_Attempt table.
    ' Stores one answer event against a curriculum question.
    Public Property ID As Integer
    Public Property Student_ID As Integer
    Public Property Curriculum_Node_ID As Integer
    Public Property Question_ID As Integer
    Public Property Difficulty As Integer
    Public Property Correct As Boolean
    ''' <summary>
    ''' The score change for one answer is Score_After minus Score_Before, so 70 before and 78 after
    ''' means +8.
    ''' </summary>
    Public Property Score_Before As Integer
    Public Property Score_After As Integer
    Public Property Response_Text As String
    Public Property Duration_Seconds As Integer
    Public Property Attempted_At As String
End Class

Public Class Almanac_Practice_Goal
    ' Represents a row from the Almanac_Practice_Goal table.
    ' Target scores can be assigned to students, groups, classes, or subjects.
    Public Property ID As Integer
    ''' <summary>
    ''' Every target field is nullable, and nothing in this class requires exactly one of them to be
    ''' set or stops several from being set together.
    ''' </summary>
    Public Property Student_ID As Integer?
    Public Property Class_ID As Integer?
    Public Property Group_ID As Integer?
    Public Property Subject_ID As Integer?
    Public Property Curriculum_Node_ID As Integer?
    Public Property Target_Score As Integer
    Public Property Due_Date As String
    Public Property Status As String
    Public Property Note As String
    Public Property Created_By As Integer?
    Public Property Created_At As String
    Public Property Updated_At As String
End Class

Public Class Almanac_Homework_Assignment
    ' Represents a row from the Almanac_Homework_Assignment table.
    ' Stores a learning task assigned to a class, a group,
    ' or a single student.
    Public Property ID As Integer
    Public Property Title As String
    Public Property Instructions As String
    ''' <summary>
    ''' As with goals, the class, group and student targets are all optional, so a row may name any
    ''' combination of them, or none.
    ''' </summary>
    Public Property Class_ID As Integer?
    Public Property Group_ID As Integer?
    Public Property Student_ID As Integer?
    Public Property Subject_ID As Integer?
    Public Property Curriculum_Node_ID As Integer?
    Public Property Due_Date As String
    Public Property Status As String
    Public Property Assigned_By As Integer?
    Public Property Completed_At As String
    Public Property Created_At As String
    Public Property Updated_At As String
End Class

Public Class Almanac_Student_Group
    ' Represents an optional teacher-managed student group.
    ' A group may be linked to a class.
    Public Property ID As Integer
    Public Property Name As String
    ''' <summary>
    ''' Nothing when the group is not linked to a class.
    ''' </summary>
    Public Property Class_ID As Integer?
    Public Property Class_Name As String
    Public Property Note As String
    Public Property Student_Count As Integer

    ''' <summary>
    ''' The group name is what lists and combo boxes show for this object.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Name
    End Function
End Class

Public Class Almanac_Student_Group_Member
    ' Represents one student inside an Almanac student group.
    Public Property ID As Integer
    Public Property Group_ID As Integer
    Public Property Group_Name As String
    Public Property Student_ID As Integer
    Public Property Student_Name As String
    Public Property Class_ID As Integer?
    Public Property Class_Name As String
End Class
