' Decides whether this installation may run by checking signed offline licenses against a per-user
' machine identity and a clock that is only allowed to move forward. Public entry points take
' SyncRoot, then try company licenses (format version 2, one JSON file per company) through
' ValidateCompanyFile, and fall back to machine-bound licenses in DPAPI-encrypted .dat files
' through LoadValidLicenses. The identity comes from LoadOrCreateIdentity: a non-exportable TPM
' ECDSA key proven by signing a random challenge, or a random DPAPI secret when the TPM is
' unavailable. Every accepted license passes through ValidateAndAdvanceClockState, which keeps the
' highest UTC time seen in both a file and the registry. A company's last accepted revision is
' kept in the registry so that older files are refused.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Security.Principal
Imports System.Text
Imports System.Text.Json
Imports Microsoft.Win32

''' <summary>
''' Static-only guard; the private constructor prevents instances, and all shared state below is
''' read and written under SyncLock SyncRoot by the public members.
''' </summary>
Public NotInheritable Class OfflineLicenseGuard
    ''' <summary>
    ''' Renaming this key makes GetOrCreateTpmPublicKey create a new TPM key. Every stored TPM
    ''' identity then fails the public-key comparison and raises
    ''' SyneNoIdentityMismatchException.
    ''' </summary>
    Private Const ClientKeyName As String = "root.SyneNo.ClientIdentity.v1"
    ''' <summary>
    ''' Registry key under HKCU that holds the protected clock state, mirroring license-clock.dat so
    ''' that deleting one copy does not reset the clock.
    ''' </summary>
    Private Const StateRegistryPath As String = "Software\root\SyneNo 2\OfflineLicense"
    ''' <summary>
    ''' Extra entropy passed to DPAPI by ProtectState and UnprotectState; data protected with other
    ''' entropy cannot be read back here.
    ''' </summary>
    Private Shared ReadOnly StateEntropy As Byte() = Encoding.UTF8.GetBytes("root.syneno.offline-license.state.v1")
    ''' <summary>
    ''' Single lock for every public entry point; Monitor locks are reentrant, so
    ''' ValidateCurrentContext may call ValidateAnyLicense while holding it.
    ''' </summary>
    Private Shared ReadOnly SyncRoot As New Object()
    ''' <summary>
    ''' Cache of verified .dat payloads keyed by path (case-insensitive), storing a "ticks|length"
    ''' stamp so a rewritten file is verified again; used only after EnableSessionIdentityCache.
    ''' </summary>
    Private Shared ReadOnly VerifiedLicenseFiles As New Dictionary(Of String, (String, SyneNoLicensePayload))(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Shared serializer settings for the identity record and clock state, with camelCase names
    ''' written and read case-insensitively.
    ''' </summary>
    Private Shared ReadOnly JsonOptions As New JsonSerializerOptions() With {
        .PropertyNamingPolicy = JsonNamingPolicy.CamelCase,
        .PropertyNameCaseInsensitive = True,
        .WriteIndented = True
    }
    ''' <summary>
    ''' Off by default; while False, LoadOrCreateIdentity and LoadValidLicenses reread and reverify
    ''' on every call.
    ''' </summary>
    Private Shared _cacheIdentity As Boolean
    ''' <summary>
    ''' File stamp ("fullpath|ticks|length") of client-identity.dat when _checkedIdentity was last
    ''' loaded.
    ''' </summary>
    Private Shared _identityStamp As String
    Private Shared _checkedIdentity As ClientIdentityRecord
    ''' <summary>
    ''' Company and database of the last successful ValidateForConnection, reused by
    ''' ValidateCurrentContext.
    ''' </summary>
    Private Shared _activeCompanyGuid As String
    Private Shared _activeDatabaseName As String

    ''' <summary>
    ''' Turns on identity and license-file caching for the rest of the process; nothing in this
    ''' class turns it off again.
    ''' </summary>
    Public Shared Sub EnableSessionIdentityCache()
        SyncLock SyncRoot
            _cacheIdentity = True
        End SyncLock
    End Sub

    ''' <summary>
    ''' Forces the next call to reload and reprove the identity and reverify every license file; the
    ''' caching flag and the active company stay as they are.
    ''' </summary>
    Public Shared Sub InvalidateSessionIdentityCache()
        SyncLock SyncRoot
            _identityStamp = Nothing
            _checkedIdentity = Nothing
            VerifiedLicenseFiles.Clear()
        End SyncLock
    End Sub
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Validates without a company filter: any company license file wins first; otherwise the
    ''' machine license that expires last is chosen and advances the clock. Any exception becomes an
    ''' invalid result with its message.
    ''' </summary>
    Public Shared Function ValidateAnyLicense() As OfflineLicenseValidationResult
        SyncLock SyncRoot
            Try
                ' Nothing means no company license applies, so the per-machine .dat licenses
                ' decide.
                Dim companyValidation = ValidateCompanyFile(Nothing)
                If companyValidation IsNot Nothing Then Return companyValidation
                Dim licences = LoadValidLicenses(LoadOrCreateIdentity(), Nothing, Nothing)
                If licences.Count = 0 Then Return InvalidResult("Не е пронајдена важечка лиценца за овој компјутер.")
                ' With several valid licenses, the one with the latest ValidUntilUtc is reported
                ' and recorded in the clock state.
                Dim licence = licences.OrderByDescending(Function(item) item.ValidUntilUtc).First()
                ValidateAndAdvanceClockState(licence)
                Return ValidResult(licence)
            Catch ex As Exception
                Trace.TraceError($"offline license validation failed: {ex}")
                Return InvalidResult(ex.Message)
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Validates for a chosen company; on success the company GUID and database are remembered so
    ''' that ValidateCurrentContext checks the same context later.
    ''' </summary>
    Public Shared Function ValidateForConnection(connection As User_Connection) As OfflineLicenseValidationResult
        If connection Is Nothing Then Return InvalidResult("Не е избрана фирма за лиценцна проверка.")
        SyncLock SyncRoot
            Try
                ' A company file matching Company_ID takes precedence over machine licenses; the
                ' active context changes only when it is valid.
                Dim companyValidation = ValidateCompanyFile(connection.Company_ID)
                If companyValidation IsNot Nothing Then
                    If companyValidation.IsValid Then
                        _activeCompanyGuid = connection.Company_ID
                        _activeDatabaseName = connection.Database
                    End If
                    Return companyValidation
                End If
                Dim identity = LoadOrCreateIdentity()
                ' Blank or null values become empty strings, which LicenseMatchesCompany treats as
                ' "no filter" for that field.
                Dim companyGuid = If(connection.Company_ID, String.Empty).Trim()
                Dim databaseName = If(connection.Database, String.Empty).Trim()
                Dim licences = LoadValidLicenses(identity, companyGuid, databaseName)
                If licences.Count = 0 Then
                    Return InvalidResult($"Нема важечка SyneNo лиценца за фирмата {If(connection.Short_Name, databaseName)}.")
                End If
                Dim licence = licences.OrderByDescending(Function(item) item.ValidUntilUtc).First()
                ValidateAndAdvanceClockState(licence)
                _activeCompanyGuid = companyGuid
                _activeDatabaseName = databaseName
                Return ValidResult(licence)
            Catch ex As SyneNoIdentityMismatchException
                Return New OfflineLicenseValidationResult() With {
                    .IsValid = False,
                    .RequiresIdentityRenewal = True,
                    .Message = ex.Message
                }
            Catch ex As Exception
                Trace.TraceError($"connection license validation failed: {ex}")
                Return InvalidResult(ex.Message)
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Rechecks the context remembered by ValidateForConnection; with none remembered it behaves
    ''' like ValidateAnyLicense.
    ''' </summary>
    Public Shared Function ValidateCurrentContext() As OfflineLicenseValidationResult
        SyncLock SyncRoot
            If String.IsNullOrWhiteSpace(_activeCompanyGuid) AndAlso String.IsNullOrWhiteSpace(_activeDatabaseName) Then
                Return ValidateAnyLicense()
            End If
            Try
                Dim companyValidation = ValidateCompanyFile(_activeCompanyGuid)
                If companyValidation IsNot Nothing Then Return companyValidation
                Dim licences = LoadValidLicenses(LoadOrCreateIdentity(), _activeCompanyGuid, _activeDatabaseName)
                If licences.Count = 0 Then Return InvalidResult("Важечката лиценца за активната фирма повеќе не е достапна.")
                Dim licence = licences.OrderByDescending(Function(item) item.ValidUntilUtc).First()
                ValidateAndAdvanceClockState(licence)
                Return ValidResult(licence)
            Catch ex As Exception
                Trace.TraceError($"active context license validation failed: {ex}")
                Return InvalidResult(ex.Message)
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Verifies a license envelope and persists it. Version 2 company licenses are written as plain
    ''' JSON to the company directory and then validated as a company file; other versions must
    ''' match this machine and are stored DPAPI-encrypted under the per-user licenses folder.
    ''' </summary>
    Public Shared Function StoreApprovedLicense(envelopeJson As String) As OfflineLicenseValidationResult
        SyncLock SyncRoot
            Try
                Dim licence = SyneNoOfflineLicense.ReadAndVerifyLicenseJson(envelopeJson)
                If licence.FormatVersion = 2 Then
                    ' remember is False here, so an older revision is refused without recording
                    ' anything; the revision is recorded when ValidateCompanyFile at the end
                    ' accepts the file.
                    CheckCompanyRevision(licence, remember:=False)
                    ValidateAndAdvanceClockState(licence)
                    Dim companyDestination = Path.Combine(GetCompanyLicenseDirectory(), $"{licence.CompanyGuid}.license.json")
                    Directory.CreateDirectory(GetCompanyLicenseDirectory())
                    ' Writing to a uniquely named temp file first means the destination is
                    ' replaced whole by File.Replace or File.Move and never left half written.
                    Dim temp = $"{companyDestination}.{Guid.NewGuid():N}.tmp"
                    Try
                        File.WriteAllText(temp, envelopeJson, New UTF8Encoding(False))
                        If File.Exists(companyDestination) Then
                            File.Replace(temp, companyDestination, Nothing)
                        Else
                            File.Move(temp, companyDestination)
                        End If
                    Finally
                        ' Runs on success and failure alike; after a successful Replace or Move
                        ' the temp name no longer exists, so only leftovers from a failed write
                        ' are removed.
                        If File.Exists(temp) Then
                            File.Delete(temp)
                        End If
                    End Try
                    Return ValidateCompanyFile(licence.CompanyGuid)
                End If
                Dim identity = LoadOrCreateIdentity()
                ValidateMachineAndDates(licence, identity)
                Directory.CreateDirectory(GetLicensesDirectory())
                ' Each character invalid in a file name is replaced with an underscore, e.g.
                ' license id "AB/12" is stored as "AB_12.dat"; two ids that differ only in such
                ' characters share one file.
                Dim safeName = String.Concat(licence.LicenseId.Select(Function(ch) If(Path.GetInvalidFileNameChars().Contains(ch), "_"c, ch)))
                Dim destination = Path.Combine(GetLicensesDirectory(), $"{safeName}.dat")
                EncryptStringToFile(destination, envelopeJson, DataProtectionScope.CurrentUser)
                ' The cached entry for this path is dropped so that the next LoadValidLicenses
                ' decrypts and verifies the new content.
                VerifiedLicenseFiles.Remove(destination)
                ValidateAndAdvanceClockState(licence)
                Trace.TraceInformation($"approved license stored id='{licence.LicenseId}' company_id={licence.CompanyId} valid_until='{licence.ValidUntilUtc:O}'")
                Return ValidResult(licence)
            Catch ex As Exception
                Trace.TraceError($"approved license storage failed: {ex}")
                Return InvalidResult(ex.Message)
            End Try
        End SyncLock
    End Function
    ''' <summary>
    ''' Per-user root under LocalApplicationData for the identity, clock state, machine licenses and
    ''' TPM log.
    ''' </summary>
    Private Shared Function GetLicensingDirectory() As String
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "root", "SyneNo 2", "Licensing")
    End Function

    Private Shared Function GetLicensesDirectory() As String
        Return Path.Combine(GetLicensingDirectory(), "licenses")
    End Function

    ''' <summary>
    ''' Company licenses default to a Licenses folder beside the executable; a
    ''' company-license-directory.txt beside it overrides this with an absolute or UNC path, and a
    ''' blank or relative path throws.
    ''' </summary>
    Public Shared Function GetCompanyLicenseDirectory() As String
        Dim configPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "company-license-directory.txt")
        If File.Exists(configPath) Then
            Dim directoryPath = File.ReadAllText(configPath).Trim()
            If String.IsNullOrWhiteSpace(directoryPath) OrElse Not Path.IsPathRooted(directoryPath) Then
                Throw New InvalidDataException("Патеката за фирмени лиценци мора да биде апсолутна или UNC.")
            End If
            Return directoryPath
        End If
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Licenses")
    End Function

    ''' <summary>
    ''' Returns Nothing when no company license applies, letting callers fall back to machine
    ''' licenses; otherwise returns a valid or invalid result. A null or blank companyGuid accepts
    ''' version 2 files for any company.
    ''' </summary>
    Private Shared Function ValidateCompanyFile(companyGuid As String) As OfflineLicenseValidationResult
        Dim candidates As New List(Of SyneNoLicensePayload)()
        ' Both folders are searched; Distinct prevents scanning the same folder twice when the
        ' configured company folder is the licenses folder.
        For Each folder In New String() {GetCompanyLicenseDirectory(), GetLicensesDirectory()}.Distinct(StringComparer.OrdinalIgnoreCase)
            If Not Directory.Exists(folder) Then Continue For
            For Each filePath In Directory.EnumerateFiles(folder, "*.license.json")
                Try
                    Dim item = SyneNoOfflineLicense.ReadAndVerifyLicense(filePath)
                    If item.FormatVersion = 2 AndAlso (String.IsNullOrWhiteSpace(companyGuid) OrElse
                                                       String.Equals(item.CompanyGuid, companyGuid, StringComparison.OrdinalIgnoreCase)) Then
                        candidates.Add(item)
                    End If
                Catch ex As Exception
                    ' A broken file named after the requested company (e.g. "<guid>.license.json")
                    ' fails the check at once; broken files for other companies are only logged.
                    If Not String.IsNullOrWhiteSpace(companyGuid) AndAlso
                       String.Equals(Path.GetFileName(filePath), companyGuid + ".license.json", StringComparison.OrdinalIgnoreCase) Then
                        Return InvalidResult(ex.Message)
                    End If
                    Trace.TraceWarning("Company license rejected: " + ex.Message)
                End Try
            Next
        Next
        If candidates.Count = 0 Then
            ' No usable file, but a recorded revision for this company shows one was accepted
            ' before, so its absence is an error rather than a fallback to machine licenses.
            If Not String.IsNullOrWhiteSpace(companyGuid) Then
                Using revisionKey = Registry.CurrentUser.OpenSubKey("Software\root\SyneNo 2\OfflineLicense\CompanyRevisions")
                    If revisionKey?.GetValue(companyGuid.ToLowerInvariant()) IsNot Nothing Then Return InvalidResult("Недостига веќе преземената фирмена лиценца. Преземи ја повторно.")
                End Using
            End If
            Return Nothing
        End If
        Dim failureMessage As String = Nothing
        ' Per company only the highest revision is judged; the first company that passes returns
        ' valid, and when all fail the last failure message is returned.
        For Each licenseGroup In candidates.GroupBy(Function(value) value.CompanyGuid.ToLowerInvariant())
            Dim payload = licenseGroup.OrderByDescending(Function(value) value.Revision).First()
            Try
                ' Refuses an older revision or a different license id than the one recorded, and
                ' records this revision once it passes.
                CheckCompanyRevision(payload)
                ' The clock is advanced before the status and date checks, so a suspended or
                ' out-of-period license still moves the stored maximum time forward.
                ValidateAndAdvanceClockState(payload)
                If payload.Status <> "active" AndAlso payload.Status <> "trial" Then Throw New UnauthorizedAccessException("Фирмената лиценца е суспендирана или откажана.")
                If DateTimeOffset.UtcNow < payload.ValidFromUtc OrElse DateTimeOffset.UtcNow > payload.ValidUntilUtc Then
                    ' Outside the current window the license is still accepted when the current
                    ' time falls inside any previous period (both ends inclusive).
                    If payload.PreviousPeriods IsNot Nothing AndAlso
                       payload.PreviousPeriods.Any(Function(period) DateTimeOffset.UtcNow >= period.FromUtc AndAlso DateTimeOffset.UtcNow <= period.UntilUtc) Then
                        Return ValidResult(payload)
                    End If
                    Throw New UnauthorizedAccessException("Фирмената лиценца не е во периодот на важност.")
                End If
                Return ValidResult(payload)
            Catch ex As Exception
                failureMessage = ex.Message
            End Try
        Next
        Return InvalidResult(failureMessage)
    End Function
    ''' <summary>
    ''' Stores "licenseId|revision" per company GUID (lowercased) as DPAPI-protected Base64 under
    ''' HKCU. Example: stored "L1|3" refuses L1 revision 2 and any other license id, and accepts L1
    ''' revision 3 or 4; with remember set, the accepted revision replaces the stored one.
    ''' </summary>
    Private Shared Sub CheckCompanyRevision(payload As SyneNoLicensePayload, Optional remember As Boolean = True)
        Using key = Registry.CurrentUser.CreateSubKey("Software\root\SyneNo 2\OfflineLicense\CompanyRevisions")
            Dim name = payload.CompanyGuid.ToLowerInvariant()
            Dim protectedValue = TryCast(key.GetValue(name), String)
            If protectedValue IsNot Nothing Then
                Dim parts = UnprotectState(Convert.FromBase64String(protectedValue)).Split("|"c)
                If parts.Length <> 2 OrElse parts(0) <> payload.LicenseId OrElse payload.Revision < Integer.Parse(parts(1)) Then Throw New UnauthorizedAccessException("Постара или заменета фирмена лиценца. Преземи ја тековната верзија.")
            End If
            If remember Then
                key.SetValue(name, Convert.ToBase64String(ProtectState(payload.LicenseId + "|" + payload.Revision.ToString())), RegistryValueKind.String)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Builds the request sent to the issuer from the current identity; the nonce is the one saved
    ''' in the identity record, so it stays the same until the identity is regenerated.
    ''' </summary>
    Public Shared Function CreateLicenseRequest() As SyneNoLicenseRequest
        SyncLock SyncRoot
            Dim identity = LoadOrCreateIdentity()
            Return New SyneNoLicenseRequest() With {
                .ProductCode = "syneno.hospitality",
                .MachineId = identity.MachineId,
                .BindingType = identity.BindingType,
                .ClientPublicKey = identity.ClientPublicKey,
                .CreatedUtc = DateTimeOffset.UtcNow,
                .RequestNonce = identity.RequestNonce
            }
        End SyncLock
    End Function

    ''' <summary>
    ''' Returns at once if the stored identity still loads and proves. Only on a public-key mismatch
    ''' does it build a new record from the live TPM key, prove it, and swap it in with
    ''' File.Replace, keeping the old file as a timestamped backup.
    ''' </summary>
    Public Shared Sub PrepareIdentityForLicenseRenewal()
        SyncLock SyncRoot
            Try
                LoadOrCreateIdentityCore()
                Return
            Catch ex As SyneNoIdentityMismatchException
            End Try
            Dim publicKey As String
            ' Opens the existing TPM key without creating one; if the key is missing this throws
            ' and the stored identity is left as it is.
            Using key = CngKey.Open(ClientKeyName, CngProvider.MicrosoftPlatformCryptoProvider)
                publicKey = Convert.ToBase64String(key.Export(CngKeyBlobFormat.EccPublicBlob))
            End Using
            Dim identity = New ClientIdentityRecord() With {
                .BindingType = "tpm-ecdsa-p256",
                .ClientPublicKey = publicKey,
                .MachineId = "tpm:" + ComputeSha256(publicKey),
                .RequestNonce = Convert.ToBase64String(RandomNumberGenerator.GetBytes(24))
            }
            ' Proves the new record by signing with the live key; since the record's public key
            ' was just exported from that key, this mainly checks that signing works.
            If Not IsStoredTpmIdentityCurrent(identity) Then
                Throw New CryptographicException("Тековниот TPM клуч не може да се потврди.")
            End If
            Dim identityPath = Path.Combine(GetLicensingDirectory(), "client-identity.dat")
            Dim token = Guid.NewGuid().ToString("N")
            Dim temp = $"{identityPath}.renewal-{token}.tmp"
            Dim backup = $"{identityPath}.before-renewal-{DateTime.UtcNow:yyyyMMddHHmmssfff}-{token}"
            Try
                EncryptStringToFile(temp, JsonSerializer.Serialize(identity, JsonOptions), DataProtectionScope.CurrentUser)
                File.Replace(temp, identityPath, backup)
                ' Clears the cached identity and verified licenses, since licenses bound to the
                ' old MachineId no longer match.
                InvalidateSessionIdentityCache()
            Finally
                If File.Exists(temp) Then File.Delete(temp)
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Clock check for demo mode: unlike ValidateAndAdvanceClockState there is no five-minute
    ''' tolerance, so any time earlier than the stored maximum is rejected.
    ''' </summary>
    Public Shared Function ValidateAndAdvanceDemoClock() As OfflineLicenseValidationResult
        SyncLock SyncRoot
            Try
                Dim currentUtc = DateTimeOffset.UtcNow
                Dim state = LoadClockState()
                If state IsNot Nothing AndAlso currentUtc < state.MaximumObservedUtc Then
                    Throw New UnauthorizedAccessException($"Откриено е враќање на системскиот часовник. Последното сигурно време е {state.MaximumObservedUtc.ToLocalTime():dd.MM.yyyy HH:mm:ss}.")
                End If
                Dim nextState As New LicenseClockState() With {
                    .MaximumObservedUtc = If(state Is Nothing OrElse currentUtc > state.MaximumObservedUtc, currentUtc, state.MaximumObservedUtc),
                    .LastLicenseId = If(state?.LastLicenseId, "demo"),
                    .LastLicenseHash = If(state?.LastLicenseHash, ComputeSha256("demo|" + currentUtc.ToString("O")))
                }
                SaveClockState(nextState)
                Return New OfflineLicenseValidationResult() With {.IsValid = True, .Message = "Демо часовникот е потврден."}
            Catch ex As Exception
                Trace.TraceError($"demo clock validation failed: {ex}")
                Return InvalidResult(ex.Message)
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Returns every decryptable, signature-valid .dat license bound to this identity, within its
    ''' dates and matching the filter; files that fail any step are logged and skipped, so one bad
    ''' file does not hide the others.
    ''' </summary>
    Private Shared Function LoadValidLicenses(identity As ClientIdentityRecord, companyGuid As String, databaseName As String) As List(Of SyneNoLicensePayload)
        Dim result As New List(Of SyneNoLicensePayload)()
        Directory.CreateDirectory(GetLicensesDirectory())
        For Each licensePath In Directory.EnumerateFiles(GetLicensesDirectory(), "*.dat", SearchOption.TopDirectoryOnly)
            Try
                Dim licenseFile As New FileInfo(licensePath)
                Dim stamp = $"{licenseFile.LastWriteTimeUtc.Ticks}|{licenseFile.Length}"
                Dim cached As (String, SyneNoLicensePayload) = Nothing
                Dim payload As SyneNoLicensePayload
                ' Reuses a payload only if the file's write time and length are unchanged since it
                ' was verified; machine and date checks still run each time because dates expire.
                If _cacheIdentity AndAlso VerifiedLicenseFiles.TryGetValue(licensePath, cached) AndAlso cached.Item1 = stamp Then
                    payload = cached.Item2
                Else
                    payload = SyneNoOfflineLicense.ReadAndVerifyLicenseJson(DecryptStringFromFile(licensePath, DataProtectionScope.CurrentUser))
                    If _cacheIdentity Then
                        VerifiedLicenseFiles(licensePath) = (stamp, payload)
                    End If
                End If
                ValidateMachineAndDates(payload, identity)
                If LicenseMatchesCompany(payload, companyGuid, databaseName) Then
                    result.Add(payload)
                End If
            Catch ex As Exception
                Trace.TraceWarning($"offline license ignored file='{licensePath}' reason='{ex.Message}'")
            End Try
        Next
        Return result
    End Function

    ''' <summary>
    ''' Binds a license to this identity and its window. ValidFromUtc has five minutes of grace:
    ''' with ValidFromUtc 12:00, a clock at 11:56 passes and 11:54 throws; ValidUntilUtc has none.
    ''' </summary>
    Private Shared Sub ValidateMachineAndDates(payload As SyneNoLicensePayload, identity As ClientIdentityRecord)
        If Not FixedTimeEquals(payload.MachineId, identity.MachineId) Then
            Throw New UnauthorizedAccessException("Лиценцата е издадена за друг компјутер.")
        End If
        Dim currentUtc = DateTimeOffset.UtcNow
        If currentUtc < payload.ValidFromUtc.AddMinutes(-5) Then
            Throw New UnauthorizedAccessException("Системскиот датум е пред почетокот на лиценцата.")
        End If
        If currentUtc > payload.ValidUntilUtc Then
            Throw New UnauthorizedAccessException($"SyneNo лиценцата истече на {payload.ValidUntilUtc.ToLocalTime():dd.MM.yyyy}.")
        End If
    End Sub

    ''' <summary>
    ''' An empty filter matches every license; otherwise the company GUID decides when given, and
    ''' the database name is compared only when no GUID is given.
    ''' </summary>
    Private Shared Function LicenseMatchesCompany(payload As SyneNoLicensePayload, companyGuid As String, databaseName As String) As Boolean
        If String.IsNullOrWhiteSpace(companyGuid) AndAlso String.IsNullOrWhiteSpace(databaseName) Then
            Return True
        End If
        If Not String.IsNullOrWhiteSpace(companyGuid) Then
            Return String.Equals(payload.CompanyGuid, companyGuid, StringComparison.OrdinalIgnoreCase)
        End If
        Return String.Equals(payload.DatabaseName, databaseName, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Rejects a clock more than five minutes behind the highest time seen, then stores the later
    ''' of the two. Example: stored maximum 10:00; now 09:57 passes and keeps 10:00; now 09:54
    ''' throws; now 10:30 stores 10:30.
    ''' </summary>
    Private Shared Sub ValidateAndAdvanceClockState(payload As SyneNoLicensePayload)
        Dim currentUtc = DateTimeOffset.UtcNow
        Dim state = LoadClockState()
        If state IsNot Nothing Then
            If currentUtc < state.MaximumObservedUtc.AddMinutes(-5) Then
                Throw New UnauthorizedAccessException($"Откриено е враќање на системскиот часовник. Последниот сигурен датум е {state.MaximumObservedUtc.ToLocalTime():dd.MM.yyyy HH:mm}.")
            End If
        End If
        Dim nextState As New LicenseClockState() With {
            .MaximumObservedUtc = If(state Is Nothing OrElse currentUtc > state.MaximumObservedUtc, currentUtc, state.MaximumObservedUtc),
            .LastLicenseId = payload.LicenseId,
            .LastLicenseHash = ComputeSha256(payload.LicenseId + "|" + payload.ValidUntilUtc.ToString("O"))
        }
        SaveClockState(nextState)
    End Sub
    ''' <summary>
    ''' Session cache around LoadOrCreateIdentityCore: the cached identity is reused while
    ''' client-identity.dat keeps the same path, write time and length; any failure clears the cache
    ''' before rethrowing.
    ''' </summary>
    Private Shared Function LoadOrCreateIdentity() As ClientIdentityRecord
        If Not _cacheIdentity Then Return LoadOrCreateIdentityCore()
        Dim info As New FileInfo(Path.Combine(GetLicensingDirectory(), "client-identity.dat"))
        ' "missing" never equals a stamp taken from a real file, so a file that appears later
        ' forces a reload.
        Dim stamp = If(info.Exists, $"{info.FullName}|{info.LastWriteTimeUtc.Ticks}|{info.Length}", "missing")
        If String.Equals(stamp, _identityStamp, StringComparison.Ordinal) AndAlso _checkedIdentity IsNot Nothing Then
            Return _checkedIdentity
        End If
        _checkedIdentity = Nothing
        Try
            _checkedIdentity = LoadOrCreateIdentityCore()
            ' Refresh picks up the file just created or rewritten by the core call, so the next
            ' call matches its stamp.
            info.Refresh()
            _identityStamp = $"{info.FullName}|{info.LastWriteTimeUtc.Ticks}|{info.Length}"
            Return _checkedIdentity
        Catch ex As Exception
            _identityStamp = Nothing
            _checkedIdentity = Nothing
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Loads the DPAPI-protected identity, or creates a new one when the file is missing,
    ''' unreadable or incomplete. Mismatch and TPM-unavailable errors propagate unchanged so the
    ''' stored file is kept; other failures, including a stored TPM record whose MachineId does not
    ''' match its public key, archive the file and create a new identity.
    ''' </summary>
    Private Shared Function LoadOrCreateIdentityCore() As ClientIdentityRecord
        Directory.CreateDirectory(GetLicensingDirectory())
        Dim identityPath = Path.Combine(GetLicensingDirectory(), "client-identity.dat")
        If File.Exists(identityPath) Then
            Try
                Dim existing As ClientIdentityRecord = JsonSerializer.Deserialize(Of ClientIdentityRecord)(DecryptStringFromFile(identityPath, DataProtectionScope.CurrentUser), JsonOptions)
                If existing IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(existing.MachineId) AndAlso
                   Not String.IsNullOrWhiteSpace(existing.RequestNonce) Then
                    ' The CryptographicException thrown here is caught by the generic handler
                    ' below, so a record that fails this check is archived and replaced.
                    If existing.BindingType = "tpm-ecdsa-p256" AndAlso Not IsStoredTpmIdentityCurrent(existing) Then
                        Throw New CryptographicException("TPM идентитетот на оваа SyneNo инсталација е променет.")
                    End If
                    Return existing
                End If
                ArchiveInvalidIdentity(identityPath, "identity data is incomplete")
            Catch ex As SyneNoIdentityMismatchException
                Throw
            Catch ex As TpmIdentityUnavailableException
                Throw
            Catch ex As Exception
                ArchiveInvalidIdentity(identityPath, ex.Message)
            End Try
        End If
        Dim created As ClientIdentityRecord
        Try
            ' TPM binding is tried first; if the key cannot be opened, created or exported, a
            ' DPAPI binding is used instead.
            Dim publicKey = GetOrCreateTpmPublicKey()
            created = New ClientIdentityRecord() With {
                .BindingType = "tpm-ecdsa-p256",
                .ClientPublicKey = publicKey,
                .MachineId = "tpm:" + ComputeSha256(publicKey),
                .RequestNonce = Convert.ToBase64String(RandomNumberGenerator.GetBytes(24))
            }
        Catch ex As Exception
            Trace.TraceWarning($"TPM client identity unavailable; using DPAPI binding: {ex.Message}")
            Dim secret = Convert.ToBase64String(RandomNumberGenerator.GetBytes(32))
            created = New ClientIdentityRecord() With {
                .BindingType = "dpapi-current-user-v1",
                .ClientPublicKey = String.Empty,
                .MachineId = "dpapi:" + ComputeSha256(secret & "|" & Environment.MachineName),
                .RequestNonce = Convert.ToBase64String(RandomNumberGenerator.GetBytes(24)),
                .FallbackSecret = secret
            }
        End Try
        EncryptStringToFile(identityPath, JsonSerializer.Serialize(created, JsonOptions), DataProtectionScope.CurrentUser)
        Return created
    End Function

    ''' <summary>
    ''' Copies the rejected identity file to a timestamped ".invalid-" name before it is
    ''' overwritten; a failed copy is only logged and does not stop regeneration.
    ''' </summary>
    Private Shared Sub ArchiveInvalidIdentity(identityPath As String, reason As String)
        Trace.TraceWarning($"local SyneNo identity will be regenerated: {reason}")
        Try
            Dim backupPath = identityPath & ".invalid-" & DateTime.UtcNow.ToString("yyyyMMddHHmmssfff")
            File.Copy(identityPath, backupPath, False)
        Catch ex As Exception
            Trace.TraceWarning($"invalid SyneNo identity backup failed: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Returns False when the record is not self-consistent (no public key, or MachineId not "tpm:"
    ''' plus the hash of the key). Otherwise it proves possession by signing a fresh 32-byte
    ''' challenge with the TPM key and verifying it with the stored public key.
    ''' </summary>
    Private Shared Function IsStoredTpmIdentityCurrent(stored As ClientIdentityRecord) As Boolean
        If String.IsNullOrWhiteSpace(stored.ClientPublicKey) Then Return False
        Dim expectedMachineId = "tpm:" & ComputeSha256(stored.ClientPublicKey)
        If Not FixedTimeEquals(stored.MachineId, expectedMachineId) Then Return False

        Dim lastFailure As Exception = Nothing
        ' Up to five attempts with 200 ms pauses between them (about 800 ms of waiting at most); a
        ' public-key mismatch ends the loop at once without retrying.
        For attempt = 1 To 5
            Dim stage = "create challenge"
            Dim details = $"storedPublicKeyHash={ComputeSha256(stored.ClientPublicKey)}"
            Try
                Dim challenge = RandomNumberGenerator.GetBytes(32)
                Dim signature As Byte()
                stage = "open TPM user key"
                Using key = CngKey.Open(ClientKeyName, CngProvider.MicrosoftPlatformCryptoProvider)
                    Dim liveKeyPublicKey As String = Nothing
                    Try
                        liveKeyPublicKey = Convert.ToBase64String(key.Export(CngKeyBlobFormat.EccPublicBlob))
                        details &= $" actualPublicKeyHash={ComputeSha256(liveKeyPublicKey)} publicKeysMatch={FixedTimeEquals(liveKeyPublicKey, stored.ClientPublicKey)}"
                    Catch exportFailure As Exception
                        details &= $" publicKeyExportHRESULT=0x{exportFailure.HResult:X8}"
                    End Try
                    ' If export failed, liveKeyPublicKey stays Nothing and the decision rests on
                    ' the signature check below.
                    If liveKeyPublicKey IsNot Nothing AndAlso Not FixedTimeEquals(liveKeyPublicKey, stored.ClientPublicKey) Then
                        ' The TPM key has a different public key than the one stored in the Licensing folder.
                        stage = "compare public keys"
                        Throw New SyneNoIdentityMismatchException()
                    End If
                    stage = "create TPM signer"
                    Using signer = New ECDsaCng(key)
                        signer.HashAlgorithm = CngAlgorithm.Sha256
                        stage = "sign challenge"
                        signature = signer.SignData(challenge)
                    End Using
                End Using
                stage = "import stored public key"
                Using storedKey = CngKey.Import(Convert.FromBase64String(stored.ClientPublicKey), CngKeyBlobFormat.EccPublicBlob)
                    stage = "create signature verifier"
                    Using verifier = New ECDsaCng(storedKey)
                        verifier.HashAlgorithm = CngAlgorithm.Sha256
                        stage = "verify challenge signature"
                        If verifier.VerifyData(challenge, signature) Then
                            WriteTpmDiagnostic(stage, attempt, Nothing, details)
                            Return True
                        End If
                        Throw New CryptographicException("TPM потписот не одговара на зачуваниот јавен клуч.")
                    End Using
                End Using
            Catch ex As SyneNoIdentityMismatchException
                WriteTpmDiagnostic(stage, attempt, ex, details)
                Throw
            Catch ex As Exception
                lastFailure = ex
                WriteTpmDiagnostic(stage, attempt, ex, details)
                Trace.TraceWarning($"TPM client identity proof attempt {attempt} failed: {ex.Message}")
            End Try
            If attempt < 5 Then Threading.Thread.Sleep(200)
        Next
        ' Reached only after five failed proofs; LoadOrCreateIdentityCore rethrows this type, so
        ' the stored identity is neither archived nor replaced.
        Throw New TpmIdentityUnavailableException("TPM идентитетот моментално не може да се потврди. Зачуваниот идентитет не е променет.", lastFailure)
    End Function

    ''' <summary>
    ''' Appends one record per proof attempt to tpm-diagnostics.log: process, user, SID, elevation,
    ''' assembly path, stage, the key hashes, and the exception chain with depth and HRESULT. Any
    ''' error while logging is swallowed so diagnostics never change the result.
    ''' </summary>
    Private Shared Sub WriteTpmDiagnostic(stage As String, attempt As Integer, failure As Exception, keyDetails As String)
        Try
            Dim userName As String
            Dim userSid As String
            Dim elevated As Boolean
            Using currentWindowsIdentity = WindowsIdentity.GetCurrent()
                userName = currentWindowsIdentity.Name
                userSid = currentWindowsIdentity.User?.Value
                elevated = New WindowsPrincipal(currentWindowsIdentity).IsInRole(WindowsBuiltInRole.Administrator)
            End Using
            Dim text As New StringBuilder()
            text.AppendLine($"[{DateTimeOffset.Now:O}] pid={Environment.ProcessId} user='{userName}' sid='{userSid}' elevated={elevated} root='{GetType(OfflineLicenseGuard).Assembly.Location}' stage='{stage}' attempt={attempt} success={failure Is Nothing}")
            text.AppendLine(keyDetails)
            Dim current = failure
            Dim depth = 0
            While current IsNot Nothing
                text.AppendLine($"exception[{depth}] type={current.GetType().FullName} HRESULT=0x{current.HResult:X8} message={current.Message}")
                current = current.InnerException
                depth += 1
            End While
            If failure IsNot Nothing Then
                text.AppendLine(failure.ToString())
            End If
            Directory.CreateDirectory(GetLicensingDirectory())
            File.AppendAllText(Path.Combine(GetLicensingDirectory(), "tpm-diagnostics.log"), text.ToString(), Encoding.UTF8)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Opens the named TPM key or creates it as a non-exportable P-256 signing key, and returns
    ''' only its public blob in Base64; the handle is always disposed.
    ''' </summary>
    Private Shared Function GetOrCreateTpmPublicKey() As String
        Dim key As CngKey = Nothing
        Try
            If CngKey.Exists(ClientKeyName, CngProvider.MicrosoftPlatformCryptoProvider) Then
                key = CngKey.Open(ClientKeyName, CngProvider.MicrosoftPlatformCryptoProvider)
            Else
                Dim parameters As New CngKeyCreationParameters() With {
                    .Provider = CngProvider.MicrosoftPlatformCryptoProvider,
                    .KeyUsage = CngKeyUsages.Signing,
                    .ExportPolicy = CngExportPolicies.None
                }
                key = CngKey.Create(CngAlgorithm.ECDsaP256, ClientKeyName, parameters)
            End If
            Return Convert.ToBase64String(key.Export(CngKeyBlobFormat.EccPublicBlob))
        Finally
            If key IsNot Nothing Then key.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads the clock state from both the file and the registry and returns the one with the later
    ''' MaximumObservedUtc, or Nothing when neither exists. If either existed but none could be
    ''' read, it throws instead of starting again from no state.
    ''' </summary>
    Private Shared Function LoadClockState() As LicenseClockState
        Dim candidates As New List(Of LicenseClockState)()
        Dim hadStoredState = False


        Dim clockFile = Path.Combine(GetLicensingDirectory(), "license-clock.dat")
        If File.Exists(clockFile) Then
            hadStoredState = True
            Try
                Dim fileState = JsonSerializer.Deserialize(Of LicenseClockState)(
                UnprotectState(Convert.FromBase64String(File.ReadAllText(clockFile, Encoding.UTF8))),
                JsonOptions)
                If fileState IsNot Nothing Then candidates.Add(fileState)
            Catch ex As Exception
                Trace.TraceWarning($"offline license clock file rejected: {ex.Message}")
            End Try
        End If

        Try
            Using key = Registry.CurrentUser.OpenSubKey(StateRegistryPath, False)
                Dim protectedState = TryCast(key?.GetValue("State"), String)
                If Not String.IsNullOrWhiteSpace(protectedState) Then
                    hadStoredState = True
                    Dim registryState = JsonSerializer.Deserialize(Of LicenseClockState)(UnprotectState(Convert.FromBase64String(protectedState)), JsonOptions)
                    If registryState IsNot Nothing Then candidates.Add(registryState)
                End If
            End Using
        Catch ex As Exception
            Trace.TraceWarning($"offline license clock registry value rejected: {ex.Message}")
        End Try

        If candidates.Count = 0 AndAlso hadStoredState Then
            ' A stored clock state existed but could not be read. It is the local device's memory of the latest known valid time.
            ' Throw a security exception if we can't determine the most recent date.
            ' This prevents rolling back the clock to an old unprotected state.
            Throw New CryptographicException("Локалната временска состојба на лиценцата е оштетена или променета.")
        End If


        Return candidates.OrderByDescending(Function(item) item.MaximumObservedUtc).FirstOrDefault()
    End Function

    ''' <summary>
    ''' Writes the same protected string to license-clock.dat (through a temp file moved over the
    ''' old one) and to the registry, keeping both copies in step for LoadClockState.
    ''' </summary>
    Private Shared Sub SaveClockState(state As LicenseClockState)
        Directory.CreateDirectory(GetLicensingDirectory())
        Dim protectedState = Convert.ToBase64String(ProtectState(JsonSerializer.Serialize(state, JsonOptions)))
        Dim clockFile = Path.Combine(GetLicensingDirectory(), "license-clock.dat")
        Dim temp = clockFile & ".tmp"
        File.WriteAllText(temp, protectedState, New UTF8Encoding(False))
        File.Move(temp, clockFile, True)

        Using key = Registry.CurrentUser.CreateSubKey(StateRegistryPath, True)
            key.SetValue("State", protectedState, RegistryValueKind.String)
        End Using
    End Sub


    ''' <summary>
    ''' DPAPI with CurrentUser scope and StateEntropy; only the same Windows user on this machine
    ''' can unprotect the result.
    ''' </summary>
    Private Shared Function ProtectState(json As String) As Byte()
        Return ProtectedData.Protect(Encoding.UTF8.GetBytes(json), StateEntropy, DataProtectionScope.CurrentUser)
    End Function

    Private Shared Function UnprotectState(bytes As Byte()) As String
        Return Encoding.UTF8.GetString(ProtectedData.Unprotect(bytes, StateEntropy, DataProtectionScope.CurrentUser))
    End Function

    ''' <summary>
    ''' Lowercase hexadecimal SHA-256 of the UTF-8 text, giving 64 characters; null is hashed like
    ''' an empty string.
    ''' </summary>
    Private Shared Function ComputeSha256(value As String) As String
        Return Convert.ToHexString(SHA256.HashData(Encoding.UTF8.GetBytes(If(value, String.Empty)))).ToLowerInvariant()
    End Function

    ''' <summary>
    ''' Compares UTF-8 bytes in time that does not depend on where they first differ; different
    ''' lengths return False before comparing, and null is treated like an empty string.
    ''' </summary>
    Private Shared Function FixedTimeEquals(left As String, right As String) As Boolean
        Dim leftBytes As Byte() = Encoding.UTF8.GetBytes(If(left, String.Empty))
        Dim rightBytes As Byte() = Encoding.UTF8.GetBytes(If(right, String.Empty))
        Return leftBytes.Length = rightBytes.Length AndAlso CryptographicOperations.FixedTimeEquals(leftBytes, rightBytes)
    End Function

    Private Shared Function ValidResult(payload As SyneNoLicensePayload) As OfflineLicenseValidationResult
        Return New OfflineLicenseValidationResult() With {
            .IsValid = True,
            .Message = $"Лиценцата важи до {payload.ValidUntilUtc.ToLocalTime():dd.MM.yyyy}.",
            .License = payload
        }
    End Function

    ''' <summary>
    ''' A blank message is replaced with a generic invalid-license text, so callers always get
    ''' something to show.
    ''' </summary>
    Private Shared Function InvalidResult(message As String) As OfflineLicenseValidationResult
        Return New OfflineLicenseValidationResult() With {
            .IsValid = False,
            .Message = If(String.IsNullOrWhiteSpace(message), "SyneNo лиценцата не е валидна.", message)
        }
    End Function

    ''' <summary>
    ''' Identity persisted in client-identity.dat; BindingType is either the TPM binding with
    ''' ClientPublicKey set, or the DPAPI binding with FallbackSecret set and an empty public key.
    ''' </summary>
    Private NotInheritable Class ClientIdentityRecord
        Public Property MachineId As String
        Public Property BindingType As String
        Public Property ClientPublicKey As String
        Public Property RequestNonce As String
        Public Property FallbackSecret As String
    End Class

    ''' <summary>
    ''' Marks a TPM that could not complete the proof, as distinct from a mismatched key, so callers
    ''' keep the stored identity instead of regenerating it.
    ''' </summary>
    Private NotInheritable Class TpmIdentityUnavailableException
        Inherits CryptographicException
        Public Sub New(message As String, innerException As Exception)
            MyBase.New(message, innerException)
        End Sub
    End Class

    ''' <summary>
    ''' Persisted clock memory; MaximumObservedUtc only moves forward, and the last license fields
    ''' record which license last advanced it.
    ''' </summary>
    Private NotInheritable Class LicenseClockState
        Public Property MaximumObservedUtc As DateTimeOffset
        Public Property LastLicenseId As String
        Public Property LastLicenseHash As String
    End Class
End Class
