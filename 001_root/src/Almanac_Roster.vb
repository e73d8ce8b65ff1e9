''' <summary>
''' Two records for rostering with an external provider: a mapping links a provider's external ID
''' for an entity type to a local ID with its sync state, and a job logs the counts of one sync run.
''' </summary>
Public Class Almanac_Roster_Mapping
    Public Property ID As Long
    Public Property Provider As String
    Public Property Entity_Type As String
    Public Property External_ID As String
    Public Property Local_ID As Long
    Public Property Sync_Status As String
    Public Property Last_Synced_At As String
End Class

Public Class Almanac_Roster_Sync_Job
    Public Property ID As Long
    Public Property Provider As String
    Public Property Status As String
    Public Property Records_Read As Integer
    Public Property Records_Created As Integer
    Public Property Records_Updated As Integer
    Public Property Records_Failed As Integer
    Public Property Error_Summary As String
    Public Property Created_At As String
End Class
