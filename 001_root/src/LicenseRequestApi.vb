' Sends license-request commands to a JSON command endpoint and maps the replies into
' LicenseRequestStatus and PendingLicenseRequest objects. Each public method builds its own data
' dictionary and hands it to SendAsync. SendAsync wraps that data in a versioned envelope with
' fresh message and conversation ids, a two-minute expiry and, when required, the caller's
' credentials. It then posts the same payload to each configured URL in turn until one answers
' with status "completed". Replies are read by lenient helpers that turn missing or mistyped
' fields into empty, zero or Nothing. The HttpClient and session id are created once and shared by
' every call.
Imports System.Globalization
Imports System.Net.Http
Imports System.Text
Imports System.Text.Json

''' <summary>
''' Holds only shared members; the private constructor stops anyone from creating an instance.
''' </summary>
Public NotInheritable Class LicenseRequestApi
    Public Const SyneNoClientAppId As String = "syneno-2"
    Public Const SyneNoRequestOperation As String = "syneno.license.request"
    ''' <summary>
    ''' These two operations are sent with the app id "root-manager" and need the caller's username
    ''' and password.
    ''' </summary>
    Public Const PendingRequestsOperation As String = "admin.syneno-license.pending"
    Public Const ModerateRequestOperation As String = "admin.syneno-license.moderate"

    ''' <summary>
    ''' The URLs are tried in this order, so the second one is only contacted after the first has
    ''' failed with an exception of any kind.
    ''' </summary>
    Private Shared ReadOnly ApiUrls As String() = {
        "https://license-api.example/api/commands",
        "https://license-api.example:50443/api/commands"
    }

    ''' <summary>
    ''' The 30-second timeout applies to each attempt, so one call can wait about a minute when both
    ''' URLs time out.
    ''' </summary>
    Private Shared ReadOnly Client As New HttpClient() With {
        .Timeout = TimeSpan.FromSeconds(30)
    }

    ''' <summary>
    ''' Created once when the class is first used and put into every envelope, so all messages sent
    ''' by this run share one session id.
    ''' </summary>
    Private Shared ReadOnly ClientSessionId As Guid = Guid.NewGuid()

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Prefers the server's error.message text; otherwise builds a generic message with the HTTP
    ''' code, so a 2xx reply whose status is not "completed" reports a success code.
    ''' </summary>
    Private Shared Function ReadApiError(root As JsonElement, statusCode As Integer) As String
        Dim [error] As JsonElement
        Dim message As JsonElement
        If root.TryGetProperty("error", [error]) AndAlso [error].ValueKind = JsonValueKind.Object AndAlso [error].TryGetProperty("message", message) AndAlso message.ValueKind = JsonValueKind.String Then
            Return message.GetString()
        End If

        Return $"XNet Listener врати HTTP {statusCode}."
    End Function

    ''' <summary>
    ''' Gives an empty string for a missing, null or non-string field, so callers can test the
    ''' result with IsNullOrWhiteSpace without checking for Nothing.
    ''' </summary>
    Private Shared Function ReadText(item As JsonElement, name As String) As String
        Dim value As JsonElement
        If Not item.TryGetProperty(name, value) OrElse value.ValueKind <> JsonValueKind.String Then
            Return String.Empty
        End If

        Return value.GetString()
    End Function

    ''' <summary>
    ''' Gives 0 when the field is missing or the number does not fit an Int32, e.g. 3000000000 or
    ''' 1.5.
    ''' </summary>
    Private Shared Function ReadInt(item As JsonElement, name As String) As Integer
        Dim value As JsonElement
        Dim result As Integer
        If Not item.TryGetProperty(name, value) OrElse Not value.TryGetInt32(result) Then
            Return 0
        End If

        Return result
    End Function

    ''' <summary>
    ''' Same fallback for ULong: a missing field, a negative number or a fraction gives 0.
    ''' </summary>
    Private Shared Function ReadULong(item As JsonElement, name As String) As ULong
        Dim value As JsonElement
        Dim result As ULong
        Return If(item.TryGetProperty(name, value) AndAlso value.TryGetUInt64(result), result, 0)
    End Function

    ''' <summary>
    ''' Parses with the invariant culture and RoundtripKind so the offset sent by the server is
    ''' kept; a missing or unparseable value gives Nothing instead of a default date.
    ''' </summary>
    Private Shared Function ReadDate(item As JsonElement, name As String) As DateTimeOffset?
        Dim value As JsonElement
        Dim timestamp As DateTimeOffset
        If item.TryGetProperty(name, value) AndAlso value.ValueKind = JsonValueKind.String AndAlso DateTimeOffset.TryParse(value.GetString(), CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, timestamp) Then
            Return timestamp
        End If

        Return Nothing
    End Function

    Public Shared Async Function DownloadCompanyAsync(connection As User_Connection, Optional appVersion As String = Nothing) As Task(Of LicenseRequestStatus)
        ' The null-conditional check rejects both a missing connection and a connection without a
        ' signed-in user.
        If connection?.User Is Nothing Then Throw New InvalidOperationException("Недостига најавениот корисник.")
        Dim root As JsonElement = Await SendAsync(
            "company.license.download",
            connection.User.Username,
            connection.User.Password,
            SyneNoClientAppId,
            appVersion,
            New Dictionary(Of String, Object) From {{"companyGuid", connection.Company_ID}},
            requireAuthentication:=True)

        Dim envelope = ReadText(root, "licenseEnvelope")
        ' A blank envelope skips the checks, so only the status and admin note carry information
        ' back.
        If Not String.IsNullOrWhiteSpace(envelope) Then
            Dim account = SyneNoOfflineLicense.ReadAndVerifyLicenseJson(envelope)
            ' After ReadAndVerifyLicenseJson, FormatVersion must be 2 and the company guid must
            ' match the connection's Company_ID (case-insensitive); otherwise the method throws
            ' instead of returning an envelope issued for another company.
            If account.FormatVersion <> 2 OrElse Not String.Equals(account.CompanyGuid, connection.Company_ID, StringComparison.OrdinalIgnoreCase) Then
                Throw New InvalidOperationException("Лиценцата не одговара на избраната фирма.")
            End If
        End If

        Return New LicenseRequestStatus With {
            .Status = ReadText(root, "status"),
            .AdminNote = ReadText(root, "adminNote"),
            .LicenseEnvelope = envelope
        }
    End Function

    ''' <summary>
    ''' The empty data dictionary means every pending request is asked for; a reply without an
    ''' "items" array yields an empty list.
    ''' </summary>
    Public Shared Async Function ListPendingAsync(username As String, password As String, Optional appVersion As String = Nothing) As Task(Of IReadOnlyList(Of PendingLicenseRequest))
        Dim root As JsonElement = Await SendAsync(
            PendingRequestsOperation,
            username,
            password,
            "root-manager",
            appVersion,
            New Dictionary(Of String, Object),
            requireAuthentication:=True)
        Dim result As New List(Of PendingLicenseRequest)()
        Dim items As JsonElement
        If root.TryGetProperty("items", items) AndAlso items.ValueKind = JsonValueKind.Array Then
            For Each item In items.EnumerateArray()
                ' A blank product code falls back to "syneno.hospitality"; missing dates become
                ' DateTimeOffset's default value because the nullable result is unwrapped.
                result.Add(New PendingLicenseRequest With {
                    .ProductCode = If(String.IsNullOrWhiteSpace(ReadText(item, "productCode")), "syneno.hospitality", ReadText(item, "productCode")),
                    .Id = ReadULong(item, "id"),
                    .UserId = ReadInt(item, "userId"),
                    .Username = ReadText(item, "username"),
                    .CompanyId = ReadInt(item, "companyId"),
                    .CompanyGuid = ReadText(item, "companyGuid"),
                    .CompanyName = ReadText(item, "companyName"),
                    .DatabaseName = ReadText(item, "databaseName"),
                    .MachineId = ReadText(item, "machineId"),
                    .BindingType = ReadText(item, "bindingType"),
                    .ClientPublicKey = ReadText(item, "clientPublicKey"),
                    .RequestNonce = ReadText(item, "requestNonce"),
                    .RequestedAtUtc = ReadDate(item, "requestedAtUtc").GetValueOrDefault(),
                    .LastCheckedAtUtc = ReadDate(item, "lastCheckedAtUtc").GetValueOrDefault()
                })
            Next
        End If

        Return result
    End Function

    Public Shared Async Function ModerateAsync(username As String, password As String, requestId As ULong, decision As String, note As String, licenseEnvelope As String, Optional appVersion As String = Nothing) As Task(Of LicenseRequestStatus)
        Dim data As Dictionary(Of String, Object) = New Dictionary(Of String, Object) From {
            {"requestId", requestId},
            {"decision", decision}
        }
        ' The note is trimmed and, like the envelope, only sent when it is not blank, so the
        ' server sees an absent key rather than an empty string.
        If Not String.IsNullOrWhiteSpace(note) Then data("note") = note.Trim()
        If Not String.IsNullOrWhiteSpace(licenseEnvelope) Then data("licenseEnvelope") = licenseEnvelope
        ' The final True is requireAuthentication, so blank admin credentials fail before any
        ' request is made.
        Dim root As JsonElement = Await SendAsync(ModerateRequestOperation, username, password, "root-manager", appVersion, data, True)
        Return New LicenseRequestStatus With {
            .RequestId = ReadULong(root, "requestId"),
            .Status = ReadText(root, "status"),
            .ValidUntilUtc = ReadDate(root, "validUntilUtc")
        }
    End Function

    Private Shared Async Function SendAsync(
        operation As String,
        username As String,
        password As String,
        clientAppId As String,
        appVersion As String,
        data As Object,
        Optional requireAuthentication As Boolean = True) As Task(Of JsonElement)

        ' The username must contain a non-space character, but the password is only checked for
        ' emptiness and is later sent untrimmed.
        If requireAuthentication AndAlso (String.IsNullOrWhiteSpace(username) OrElse String.IsNullOrEmpty(password)) Then
            Throw New InvalidOperationException("Недостигаат податоците од тековната најава за XNet Listener.")
        End If

        If String.IsNullOrWhiteSpace(clientAppId) OrElse String.IsNullOrWhiteSpace(operation) Then
            Throw New ArgumentException("Недостига clientAppId или operation за барањето за дозвола.")
        End If

        ' A single timestamp feeds both fields, so the expiry is exactly two minutes after
        ' sending, e.g. 10:00:00 gives 10:02:00; the retry to the second URL reuses this window.
        Dim now = DateTimeOffset.UtcNow
        ' Each call gets a new message id and a new conversation id, and the turn is always 1.
        Dim envelope As Dictionary(Of String, Object) = New Dictionary(Of String, Object) From {
            {"schemaVersion", 1},
            {"messageId", Guid.NewGuid()},
            {"client", New Dictionary(Of String, Object) From {
                {"appId", clientAppId.Trim()},
                {"appVersion", appVersion},
                {"clientSessionId", ClientSessionId}
            }},
            {"conversation", New Dictionary(Of String, Object) From {
                {"id", Guid.NewGuid()},
                {"turn", 1}
            }},
            {"operation", operation.Trim()},
            {"sentAtUtc", now},
            {"expiresAtUtc", now.AddMinutes(2)},
            {"data", data}
        }
        ' Only authenticated calls carry this block; SubmitOrPollAsync sends the envelope without
        ' any credentials.
        If requireAuthentication Then
            envelope("authentication") = New Dictionary(Of String, Object) From {
                {"username", username.Trim()},
                {"password", password}
            }
        End If

        ' Serialized once, so every URL receives identical text, including the same messageId.
        Dim payload As String = JsonSerializer.Serialize(envelope)
        Dim lastError As Exception = Nothing

        For Each endpoint In ApiUrls
            Try
                Using content As New StringContent(payload, Encoding.UTF8, "application/json")
                    Using response As HttpResponseMessage = Await Client.PostAsync(endpoint, content)
                        Dim text As String = Await response.Content.ReadAsStringAsync()
                        ' A body that is not JSON, such as an HTML error page, throws here and is
                        ' caught below, so the next URL is tried.
                        Using document As JsonDocument = JsonDocument.Parse(text)
                            Dim root = document.RootElement
                            Dim status As JsonElement
                            ' Success needs both a 2xx code and a "status" of "completed" in any
                            ' letter case.
                            If response.IsSuccessStatusCode AndAlso root.TryGetProperty("status", status) AndAlso String.Equals(status.GetString(), "completed", StringComparison.OrdinalIgnoreCase) Then
                                Dim dataElement As JsonElement
                                ' Clone is required because the document is disposed at End Using,
                                ' and the returned element would otherwise point into freed
                                ' memory.
                                If root.TryGetProperty("data", dataElement) Then Return dataElement.Clone()
                                Throw New InvalidOperationException("XNet Listener врати одговор без data.")
                            End If

                            ' A rejection such as wrong credentials is also caught below, so the
                            ' same request is sent again to the next URL.
                            Throw New InvalidOperationException(ReadApiError(root, CInt(response.StatusCode)))
                        End Using
                    End Using
                End Using
            Catch ex As Exception
                ' Only the most recent failure is kept; the error from an earlier URL is
                ' discarded.
                lastError = ex
            End Try
        Next

        ' With a non-empty URL list, lastError is always set here, so the fallback text only
        ' appears when no URL was tried.
        Throw New InvalidOperationException(If(lastError?.Message, "XNet Listener не е достапен."), lastError)
    End Function

    ''' <summary>
    ''' The caller chooses both the app id and the operation, and the request is sent without
    ''' authentication.
    ''' </summary>
    Public Shared Async Function SubmitOrPollAsync(clientAppId As String, operation As String, request As LicenseRequestSubmission, Optional appVersion As String = Nothing) As Task(Of LicenseRequestStatus)
        If request Is Nothing Then Throw New ArgumentNullException(NameOf(request))
        ' Each text field is turned from Nothing into an empty string and trimmed, so the server
        ' always receives all six keys as strings.
        Dim data As Object = New Dictionary(Of String, Object) From {
            {"companyGuid", If(request.CompanyGuid, String.Empty).Trim()},
            {"databaseName", If(request.DatabaseName, String.Empty).Trim()},
            {"machineId", If(request.MachineId, String.Empty).Trim()},
            {"bindingType", If(request.BindingType, String.Empty).Trim()},
            {"clientPublicKey", If(request.ClientPublicKey, String.Empty).Trim()},
            {"requestNonce", If(request.RequestNonce, String.Empty).Trim()},
            {"submitNew", request.SubmitNew}
        }
        Dim root As JsonElement = Await SendAsync(operation, Nothing, Nothing, clientAppId, appVersion, data, requireAuthentication:=False)

        ' Fields missing from the reply become empty, zero or Nothing, e.g. a reply without
        ' "licenseEnvelope" gives an empty LicenseEnvelope.
        Return New LicenseRequestStatus With {
            .RequestId = ReadULong(root, "requestId"),
            .Status = ReadText(root, "status"),
            .AdminNote = ReadText(root, "adminNote"),
            .RequestedAtUtc = ReadDate(root, "requestedAtUtc"),
            .ReviewedAtUtc = ReadDate(root, "reviewedAtUtc"),
            .ValidUntilUtc = ReadDate(root, "validUntilUtc"),
            .LicenseEnvelope = ReadText(root, "licenseEnvelope"),
            .AttemptCount = ReadInt(root, "attemptCount"),
            .MaxAttempts = ReadInt(root, "maxAttempts")
        }
    End Function
End Class
