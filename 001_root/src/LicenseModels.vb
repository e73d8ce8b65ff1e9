' Public API friendly DTOs for request/status responses.
Public NotInheritable Class LicenseRequestSubmission
    Public Property CompanyGuid As String
    Public Property DatabaseName As String
    Public Property MachineId As String
    Public Property BindingType As String
    Public Property ClientPublicKey As String
    Public Property RequestNonce As String
    Public Property SubmitNew As Boolean
End Class
''' <summary>
''' Status reply for one request; its three timestamps are nullable, so each can hold no value,
''' unlike the non-nullable ones in PendingLicenseRequest.
''' </summary>
Public NotInheritable Class LicenseRequestStatus
    ''' <summary>
    ''' Unsigned like PendingLicenseRequest.Id, so the two can carry the same identifier without
    ''' conversion.
    ''' </summary>
    Public Property RequestId As ULong
    Public Property Status As String
    Public Property AdminNote As String
    Public Property RequestedAtUtc As DateTimeOffset?
    Public Property ReviewedAtUtc As DateTimeOffset?
    Public Property ValidUntilUtc As DateTimeOffset?
    Public Property LicenseEnvelope As String
    ''' <summary>
    ''' Both counts are plain integers; nothing in this class keeps AttemptCount at or below
    ''' MaxAttempts.
    ''' </summary>
    Public Property AttemptCount As Integer
    Public Property MaxAttempts As Integer
End Class
Public NotInheritable Class PendingLicenseRequest
    ''' <summary>
    ''' The default product code applies whenever a caller never assigns one.
    ''' </summary>
    Public Property ProductCode As String = "syneno.hospitality"
    Public Property Id As ULong
    Public Property UserId As Integer
    Public Property Username As String
    Public Property CompanyId As Integer
    Public Property CompanyGuid As String
    Public Property CompanyName As String
    Public Property DatabaseName As String
    Public Property MachineId As String
    Public Property BindingType As String
    Public Property ClientPublicKey As String
    Public Property RequestNonce As String
    ''' <summary>
    ''' Non-nullable, so an unset timestamp holds DateTimeOffset's default value instead of being
    ''' empty.
    ''' </summary>
    Public Property RequestedAtUtc As DateTimeOffset
    Public Property LastCheckedAtUtc As DateTimeOffset
End Class
