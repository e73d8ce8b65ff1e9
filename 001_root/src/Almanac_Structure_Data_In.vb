''' <summary>
''' Holds one flat set of optional input values, with no logic or validation of its own, so any
''' check on which fields an action needs must happen wherever the object is read. Action starts as
''' "read" when nothing sets it, and every other property starts empty. The nullable numbers and
''' flags keep "not supplied" apart from zero or False, but Primary_Contact and Practical are plain
''' Boolean, so an unset value reads as False. Dates, times and the *_JSON fields stay raw strings
''' and are never parsed here, and Curriculum_Items stays Nothing until a list is assigned.
''' </summary>
Public Class Almanac_Structure_Data_In

    Public Property Company_GUID As String
    Public Property Action As String = "read"
    Public Property ID As Integer?
    Public Property Name As String
    Public Property Title As String
    Public Property Code As String
    Public Property Number As String
    Public Property First_Name As String
    Public Property Middle_Name As String
    Public Property Last_Name As String
    Public Property Start_Date As String
    Public Property End_Date As String
    Public Property Is_Current As Boolean?
    Public Property Birth_Date As String
    Public Property Gender As String
    Public Property Email As String
    Public Property Phone As String
    Public Property Address As String
    Public Property City As String
    Public Property Role_Title As String
    Public Property Academic_Year_ID As Integer?
    Public Property Grade_Level As Integer?
    Public Property Section As String
    Public Property Sector_Code As String
    Public Property Qualification_Code As String
    Public Property Class_ID As Integer?
    Public Property Class_Subject_ID As Integer?
    Public Property Group_ID As Integer?
    Public Property Student_ID As Integer?
    Public Property Subject_ID As Integer?
    Public Property Staff_ID As Integer?
    Public Property Primary_Staff_ID As Integer?
    Public Property Additional_Staff_ID As Integer?
    Public Property Guardian_ID As Integer?
    Public Property Relationship As String
    Public Property Primary_Contact As Boolean
    Public Property Weekly_Hours As Decimal?
    Public Property Practical As Boolean
    Public Property Parent_ID As Integer?
    Public Property Curriculum_Node_ID As Integer?
    Public Property Node_Type As String
    Public Property Description As String
    Public Property Sequence_No As Integer?
    Public Property Question_Text As String
    Public Property Answer_Key As String
    Public Property Choices_JSON As String
    Public Property Explanation As String
    Public Property Difficulty As Integer?
    Public Property Question_ID As Integer?
    Public Property Correct As Boolean?
    Public Property Response_Text As String
    Public Property Duration_Seconds As Integer?
    Public Property Target_Score As Integer?
    Public Property Due_Date As String
    Public Property Status As String
    Public Property Note As String
    Public Property Permissions_JSON As String
    Public Property Question_Count As Integer?
    Public Property Correct_Count As Integer?
    Public Property Details_JSON As String
    Public Property Risk_Band As String
    Public Property Priority_JSON As String
    Public Property Actions_JSON As String
    Public Property Quiz_ID As Integer?
    Public Property Period_Name As String
    Public Property Entry_Type As String
    Public Property Objectives As String
    Public Property Activities As String
    Public Property Resources As String
    Public Property Assessment As String
    Public Property Grade_Value As Decimal?
    Public Property Points As Integer?
    Public Property Category As String
    Public Property Sender_Type As String
    Public Property Day_Of_Week As Integer?
    Public Property Start_Time As String
    Public Property End_Time As String
    Public Property Room_Name As String
    Public Property Room_ID As Integer?
    Public Property Room_Code As String
    Public Property Room_Type As String
    Public Property Capacity As Integer?
    Public Property Accessibility_Features As String
    Public Property Resource_Code As String
    Public Property Resource_Type As String
    Public Property Quantity As Integer?
    Public Property Condition_Status As String
    Public Property Target_Type As String
    Public Property Target_ID As Integer?
    Public Property Event_Date As String
    Public Property Location As String
    Public Property File_Name As String
    Public Property File_Path As String
    Public Property Mime_Type As String
    Public Property Archived As Boolean?
    Public Property Consent_Type As String
    Public Property Granted As Boolean?
    Public Property Expires_At As String
    Public Property Backup_Type As String
    Public Property Retention_Months As Integer?
    Public Property Legal_Basis As String
    Public Property Action_On_Expiry As String
    Public Property Provider As String
    Public Property Entity_Type As String
    Public Property External_ID As String
    Public Property Local_ID As Long?
    Public Property Records_Read As Integer?
    Public Property Records_Created As Integer?
    Public Property Records_Updated As Integer?
    Public Property Records_Failed As Integer?
    Public Property Error_Summary As String
    Public Property Locale As String
    Public Property Curriculum_Items As List(Of Almanac_Curriculum_Import_Item)

End Class
