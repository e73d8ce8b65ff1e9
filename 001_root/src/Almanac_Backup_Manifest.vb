' Describes one backup: its type and status, row counts held as JSON, a checksum value and its
' creator.
Imports Newtonsoft.Json.Linq

Public Class Almanac_Backup_Manifest
    Public Property ID As Long
    Public Property Backup_Type As String
    Public Property Status As String
    Public Property Row_Counts_JSON As JToken
    Public Property Checksum_Value As String
    Public Property Note As String
    Public Property Created_By As Integer?
    Public Property Created_At As String
End Class
