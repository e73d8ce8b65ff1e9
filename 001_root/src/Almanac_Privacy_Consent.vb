''' <summary>
''' Records whether a student's consent of a given type is granted, with an optional guardian, grant
''' and expiry times as text, and who last updated it.
''' </summary>
Public Class Almanac_Privacy_Consent
    Public Property ID As Long
    Public Property Student_ID As Integer
    Public Property Student_Name As String
    Public Property Guardian_ID As Integer?
    Public Property Guardian_Name As String
    Public Property Consent_Type As String
    Public Property Granted As Boolean
    Public Property Granted_At As String
    Public Property Expires_At As String
    Public Property Note As String
    Public Property Updated_By As Integer?
    Public Property Updated_At As String
End Class
