' Holds one company's school data as a single object for Newtonsoft.Json to serialize or fill, one
' typed list per kind of record, plus a counts object, one next practice question and an optional
' saved id. Each list property starts as an empty list, so a fresh instance serializes those lists
' as [] rather than null. Properties with a JsonProperty attribute use the snake_case key given
' there. The rest keep their property name as the key, and Newtonsoft matches that name
' case-insensitively when reading.
Imports Newtonsoft.Json

Public Class Almanac_Structure_Data_Out

    ''' <summary>
    ''' Kept as a String rather than a Guid, so whatever text arrives is stored and written back
    ''' unchanged, with no format check.
    ''' </summary>
    <JsonProperty("company_guid")>
    Public Property Company_GUID As String
    ''' <summary>
    ''' Has no initializer, unlike the lists, so it stays Nothing until assigned and is written as
    ''' null under default serializer settings. With no attribute, its JSON key is "Counts".
    ''' </summary>
    Public Property Counts As Almanac_Structure_Counts
    <JsonProperty("academic_years")>
    Public Property Academic_Years As New List(Of Almanac_Academic_Year)
    <JsonProperty("academic_terms")>
    Public Property Academic_Terms As New List(Of Almanac_Academic_Term)
    ''' <summary>
    ''' Classes, Subjects, Students, Staff, Guardians and Enrollments carry no attribute, so
    ''' renaming any of them changes its JSON key. Renaming an attributed property leaves its key
    ''' alone.
    ''' </summary>
    Public Property Classes As New List(Of Almanac_Class)
    Public Property Subjects As New List(Of Almanac_Subject)
    Public Property Students As New List(Of Almanac_Student)
    Public Property Staff As New List(Of Almanac_Staff)
    Public Property Guardians As New List(Of Almanac_Guardian)
    <JsonProperty("student_guardians")>
    Public Property Student_Guardians As New List(Of Almanac_Student_Guardian)
    Public Property Enrollments As New List(Of Almanac_Enrollment)
    <JsonProperty("student_groups")>
    Public Property Student_Groups As New List(Of Almanac_Student_Group)
    <JsonProperty("student_group_members")>
    Public Property Student_Group_Members As New List(Of Almanac_Student_Group_Member)
    <JsonProperty("class_subjects")>
    Public Property Class_Subjects As New List(Of Almanac_Class_Subject)
    <JsonProperty("co_teaching_assignments")>
    Public Property Co_Teaching_Assignments As New List(Of Almanac_Co_Teaching_Assignment)
    <JsonProperty("trouble_spots")>
    Public Property Trouble_Spots As New List(Of Almanac_Trouble_Spot)
    <JsonProperty("lesson_plans")>
    Public Property Lesson_Plans As New List(Of Almanac_Lesson_Plan)
    <JsonProperty("journal_entries")>
    Public Property Journal_Entries As New List(Of Almanac_Journal_Entry)
    <JsonProperty("student_rewards")>
    Public Property Student_Rewards As New List(Of Almanac_Student_Reward)
    <JsonProperty("parent_messages")>
    Public Property Parent_Messages As New List(Of Almanac_Parent_Message)
    <JsonProperty("absence_excuses")>
    Public Property Absence_Excuses As New List(Of Almanac_Absence_Excuse)
    <JsonProperty("schedule_entries")>
    Public Property Schedule_Entries As New List(Of Almanac_Schedule_Entry)
    <JsonProperty("attendance_entries")>
    Public Property Attendance_Entries As New List(Of Almanac_Attendance_Entry)
    ''' <summary>
    ''' The attribute repeats the lowercased property name, which pins the key so it survives a
    ''' rename of the property.
    ''' </summary>
    <JsonProperty("notices")>
    Public Property Notices As New List(Of Almanac_Notice)
    <JsonProperty("events")>
    Public Property Events As New List(Of Almanac_Event)
    <JsonProperty("documents")>
    Public Property Documents As New List(Of Almanac_Document)
    <JsonProperty("audit_log")>
    Public Property Audit_Log As New List(Of Almanac_Audit_Entry)
    <JsonProperty("privacy_consents")>
    Public Property Privacy_Consents As New List(Of Almanac_Privacy_Consent)
    <JsonProperty("retention_policies")>
    Public Property Retention_Policies As New List(Of Almanac_Retention_Policy)
    <JsonProperty("roster_mappings")>
    Public Property Roster_Mappings As New List(Of Almanac_Roster_Mapping)
    <JsonProperty("roster_sync_jobs")>
    Public Property Roster_Sync_Jobs As New List(Of Almanac_Roster_Sync_Job)
    <JsonProperty("backup_manifests")>
    Public Property Backup_Manifests As New List(Of Almanac_Backup_Manifest)
    ''' <summary>
    ''' Like Classes, Rooms and Standards have no attribute and serialize under their property
    ''' names.
    ''' </summary>
    Public Property Rooms As New List(Of Almanac_Room)
    <JsonProperty("school_resources")>
    Public Property School_Resources As New List(Of Almanac_School_Resource)
    <JsonProperty("curriculum_nodes")>
    Public Property Curriculum_Nodes As New List(Of Almanac_Curriculum_Node)
    <JsonProperty("curriculum_questions")>
    Public Property Curriculum_Questions As New List(Of Almanac_Curriculum_Question)
    Public Property Standards As New List(Of Almanac_Standard)
    <JsonProperty("curriculum_standard_map")>
    Public Property Curriculum_Standard_Map As New List(Of Almanac_Curriculum_Standard_Map)
    <JsonProperty("curriculum_resources")>
    Public Property Curriculum_Resources As New List(Of Almanac_Curriculum_Resource)
    <JsonProperty("curriculum_resource_map")>
    Public Property Curriculum_Resource_Map As New List(Of Almanac_Curriculum_Resource_Map)
    <JsonProperty("curriculum_versions")>
    Public Property Curriculum_Versions As New List(Of Almanac_Curriculum_Version)
    <JsonProperty("curriculum_translations")>
    Public Property Curriculum_Translations As New List(Of Almanac_Curriculum_Translation)
    <JsonProperty("practice_states")>
    Public Property Practice_States As New List(Of Almanac_Practice_State)
    <JsonProperty("practice_attempts")>
    Public Property Practice_Attempts As New List(Of Almanac_Practice_Attempt)
    <JsonProperty("practice_goals")>
    Public Property Practice_Goals As New List(Of Almanac_Practice_Goal)
    <JsonProperty("homework_assignments")>
    Public Property Homework_Assignments As New List(Of Almanac_Homework_Assignment)
    <JsonProperty("benchmark_sessions")>
    Public Property Benchmark_Sessions As New List(Of Almanac_Benchmark_Session)
    <JsonProperty("realtime_diagnostic_events")>
    Public Property Realtime_Diagnostic_Events As New List(Of Almanac_Realtime_Diagnostic_Event)
    <JsonProperty("screener_sessions")>
    Public Property Screener_Sessions As New List(Of Almanac_Screener_Session)
    <JsonProperty("action_plans")>
    Public Property Action_Plans As New List(Of Almanac_Action_Plan)
    <JsonProperty("teacher_quizzes")>
    Public Property Teacher_Quizzes As New List(Of Almanac_Teacher_Quiz)
    <JsonProperty("quiz_sessions")>
    Public Property Quiz_Sessions As New List(Of Almanac_Quiz_Session)
    <JsonProperty("admin_tests")>
    Public Property Admin_Tests As New List(Of Almanac_Admin_Test)
    <JsonProperty("admin_test_sessions")>
    Public Property Admin_Test_Sessions As New List(Of Almanac_Admin_Test_Session)
    <JsonProperty("official_grades")>
    Public Property Official_Grades As New List(Of Almanac_Official_Grade)
    <JsonProperty("grade_period_locks")>
    Public Property Grade_Period_Locks As New List(Of Almanac_Grade_Period_Lock)
    <JsonProperty("next_practice_question")>
    Public Property Next_Practice_Question As Almanac_Curriculum_Question
    <JsonProperty("saved_id")>
    Public Property Saved_ID As Integer?

End Class
