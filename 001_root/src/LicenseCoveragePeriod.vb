''' <summary>
''' Plain data holders: one pairs a UTC start and end for a coverage period, the other carries an
''' offline license check's outcome and its payload.
''' </summary>
Public Class LicenseCoveragePeriod
    Public Property FromUtc As DateTimeOffset
    Public Property UntilUtc As DateTimeOffset
End Class

Public NotInheritable Class OfflineLicenseValidationResult
    Public Property IsValid As Boolean
    Public Property RequiresIdentityRenewal As Boolean
    Public Property Message As String
    Public Property License As SyneNoLicensePayload
End Class
