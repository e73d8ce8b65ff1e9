' Decides, under one process-wide lock, whether a company in demo mode may create another bill,
' and records each bill it accepts. Demo mode is held in memory as a global flag plus a set of
' normalized company keys. TryReserveBill loads the company's stored usage state and takes the
' newest readable copy, because the state is kept twice: as a DPAPI-protected file and as a
' protected registry value. It then checks for a clock rollback and applies the limits in a fixed
' order, and finally writes both copies back. If stored state exists but no copy can be read, the
' result is a blocked decision rather than a fresh count.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.Json
Imports Microsoft.Win32
Imports System.Security.Cryptography

''' <summary>
''' Enforces the current SyneNo 2 demo limits: one item per bill, max three
''' open bills per table, max thirty bills per day for each company and a minimum
''' interval of ten minutes between bills.
''' Limits are not DB-configurable; full SyneNo is not restricted.
''' </summary>
Public NotInheritable Class SyneNoDemoUsageGuard
    Private Const MaximumBillsPerDay As Integer = 30
    Private Const MaximumBillsPerTable As Integer = 3
    Private Const MaximumItemsPerBill As Integer = 1
    Private Const RegistryPath As String = "Software\root\SyneNo 2\DemoUsage"
    ''' <summary>
    ''' Turns on demo mode for every company at once; IsDemoMode ORs this flag with the per-company
    ''' set.
    ''' </summary>
    Private Shared _globalDemoMode As Boolean
    Private Shared ReadOnly MinimumBillInterval As TimeSpan = TimeSpan.FromMinutes(10)
    ''' <summary>
    ''' Extra entropy for the registry copy; Protect and Unprotect must use identical bytes, so
    ''' changing this makes existing registry values unreadable.
    ''' </summary>
    Private Shared ReadOnly RegistryEntropy As Byte() = Encoding.UTF8.GetBytes("root.syneno.demo-usage.registry.v1")
    ''' <summary>
    ''' One lock covers the mode flag, the company set and the whole load-check-save sequence, so
    ''' two concurrent reservations cannot both pass on the same count.
    ''' </summary>
    Private Shared ReadOnly SyncRoot As New Object()
    ''' <summary>
    ''' Holds keys already lowercased by GetCompanyKey; the ignore-case comparer makes lookups agree
    ''' regardless.
    ''' </summary>
    Private Shared ReadOnly DemoCompanies As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Shared by both stored copies so they serialize identically; reads accept any property-name
    ''' casing.
    ''' </summary>
    Private Shared ReadOnly JsonOptions As New JsonSerializerOptions With {
        .PropertyNamingPolicy = JsonNamingPolicy.CamelCase,
        .PropertyNameCaseInsensitive = True,
        .WriteIndented = True
    }

    Private Sub New()
    End Sub

    Public Shared Sub SetDemoMode(connection As User_Connection, enabled As Boolean)
        Dim companyKey = GetCompanyKey(connection)
        ' A connection with neither company ID nor database name yields an empty key and is
        ' ignored here, so only the global flag can put it in demo mode.
        If String.IsNullOrWhiteSpace(companyKey) Then Return

        SyncLock SyncRoot
            If enabled Then
                DemoCompanies.Add(companyKey)
            Else
                DemoCompanies.Remove(companyKey)
            End If
        End SyncLock
    End Sub

    Public Shared Function IsDemoMode(connection As User_Connection) As Boolean
        Dim companyKey = GetCompanyKey(connection)

        SyncLock SyncRoot
            Return _globalDemoMode OrElse
                   (Not String.IsNullOrWhiteSpace(companyKey) AndAlso DemoCompanies.Contains(companyKey))
        End SyncLock
    End Function

    Public Shared Sub SetGlobalDemoMode(enabled As Boolean)
        SyncLock SyncRoot
            _globalDemoMode = enabled
        End SyncLock
    End Sub

    ''' <summary>
    ''' A tableNumber of zero or less means no table, so the per-table cap is skipped;
    ''' openBillsOnTable comes from the caller and is not counted here. On success the result
    ''' carries the count after this bill.
    ''' </summary>
    Public Shared Function TryReserveBill(connection As User_Connection, tableNumber As Integer, itemCount As Integer, openBillsOnTable As Integer) As SyneNoDemoUsageDecision
        ' Non-demo callers are allowed with a zero count and no stored state is touched.
        If Not IsDemoMode(connection) Then
            Return Allowed(0)
        End If

        SyncLock SyncRoot
            Try
                ' Checked before any state is loaded; a non-valid result blocks with its message
                ' and a zero count.
                Dim licenseDecision = OfflineLicenseGuard.ValidateAndAdvanceDemoClock()
                If Not licenseDecision.IsValid Then
                    Return Blocked(licenseDecision.Message, 0)
                End If

                Dim companyKey = GetCompanyKey(connection)
                Dim state = LoadState(companyKey)
                Dim nowUtc = DateTimeOffset.UtcNow
                ' The day key comes from local time while stored timestamps are UTC, so the daily
                ' counter resets at local midnight.
                Dim dayKey = DateTime.Now.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)

                ' If the clock is now earlier than the latest time ever recorded, the bill is
                ' blocked and nothing is saved.
                If state IsNot Nothing AndAlso nowUtc < state.MaximumObservedUtc Then
                    Return Blocked($"Откриено е враќање на системскиот часовник. Последното сигурно време е {state.MaximumObservedUtc.ToLocalTime():dd.MM.yyyy HH:mm:ss}.", state.BillsUsedToday)
                End If

                ' First use for this company: start a record for today with a zero count.
                If state Is Nothing Then
                    state = New DemoUsageState With {
                        .CompanyKey = companyKey,
                        .DayKey = dayKey
                    }
                ElseIf Not String.Equals(state.DayKey, dayKey, StringComparison.Ordinal) Then
                    ' A new day resets only the count; LastBillUtc is kept, so the ten-minute
                    ' interval still applies across midnight.
                    state.DayKey = dayKey
                    state.BillsUsedToday = 0
                End If

                ' Advanced even when the bill is then rejected, because rejections also save, so a
                ' later rollback below this moment is still caught.
                state.MaximumObservedUtc = If(nowUtc > state.MaximumObservedUtc, nowUtc, state.MaximumObservedUtc)

                ' Limits run in order: items, table, daily count, interval; each rejection still
                ' persists the advanced observed time.
                If itemCount > MaximumItemsPerBill Then
                    SaveState(companyKey, state)
                    Return Blocked("Во демо верзијата е дозволен максимум 1 артикл на сметка.", state.BillsUsedToday)
                End If

                If tableNumber > 0 AndAlso openBillsOnTable >= MaximumBillsPerTable Then
                    SaveState(companyKey, state)
                    Return Blocked("Во демо верзијата се дозволени максимум 3 отворени сметки на една маса.", state.BillsUsedToday)
                End If

                ' With a cap of 30, a stored count of 30 blocks; IsMatchingState also rejects
                ' stored counts above 30.
                If state.BillsUsedToday >= MaximumBillsPerDay Then
                    SaveState(companyKey, state)
                    Return Blocked("Достигнат е дневниот лимит од 30 сметки во демо верзијата.", state.BillsUsedToday)
                End If

                If state.LastBillUtc.HasValue Then
                    Dim earliestNextBillUtc = state.LastBillUtc.Value.Add(MinimumBillInterval)
                    ' Example: last bill 12:00:00, now 12:03:30, earliest 12:10:00; the 6.5-minute
                    ' wait rounds up to 7, and Math.Max reports 1 when under a minute remains.
                    If nowUtc < earliestNextBillUtc Then
                        SaveState(companyKey, state)
                        Dim waitTime = earliestNextBillUtc - nowUtc
                        Return Blocked($"Следната демо сметка може да се креира за {Math.Max(1, CInt(Math.Ceiling(waitTime.TotalMinutes)))} минути.", state.BillsUsedToday)
                    End If
                End If

                ' Accepted: record the bill time and raise the count before saving, so the
                ' interval and cap see it next time.
                state.LastBillUtc = nowUtc
                state.MaximumObservedUtc = nowUtc
                state.BillsUsedToday += 1
                SaveState(companyKey, state)

                Return Allowed(state.BillsUsedToday)
            Catch ex As Exception
                ' Any failure, including the exception LoadState throws for unreadable state or a
                ' failed write, blocks with a zero count instead of allowing the bill.
                Return Blocked("Демо продажбата е блокирана бидејќи локалната заштитна состојба е оштетена или недостапна: " & ex.Message, 0)
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Reads the file and the registry copy independently; either one alone is enough.
    ''' </summary>
    Private Shared Function LoadState(companyKey As String) As DemoUsageState
        Dim candidates As New List(Of DemoUsageState)()
        Dim hasUnreadableState = False
        Dim filePath = GetStateFilePath(companyKey)

        If File.Exists(filePath) Then
            ' Set before decrypting, so a present file that fails to decrypt, parse or match still
            ' counts as altered state.
            hasUnreadableState = True
            Try
                Dim state = JsonSerializer.Deserialize(Of DemoUsageState)(DecryptStringFromFile(filePath, DataProtectionScope.CurrentUser), JsonOptions)
                If IsMatchingState(state, companyKey) Then
                    candidates.Add(state)
                End If
            Catch
            End Try
        End If

        Try
            ' A missing key gives Nothing, and the null-conditional call then yields no value,
            ' which counts as no registry copy.
            Using registryKey = Registry.CurrentUser.OpenSubKey(RegistryPath, writable:=False)
                Dim registryValue = TryCast(registryKey?.GetValue(GetRegistryValueName(companyKey)), String)
                If Not String.IsNullOrWhiteSpace(registryValue) Then
                    hasUnreadableState = True
                    Dim unprotected = ProtectedData.Unprotect(Convert.FromBase64String(registryValue), RegistryEntropy, DataProtectionScope.CurrentUser)
                    Dim state = JsonSerializer.Deserialize(Of DemoUsageState)(Encoding.UTF8.GetString(unprotected), JsonOptions)
                    If IsMatchingState(state, companyKey) Then
                        candidates.Add(state)
                    End If
                End If
            End Using
        Catch
        End Try

        ' If something was stored but nothing validated, throw so TryReserveBill blocks; if
        ' nothing was stored at all, return Nothing to signal first use.
        If candidates.Count = 0 Then
            If hasUnreadableState Then
                Throw New CryptographicException("Демо состојбата е изменета и не може да се потврди.")
            End If

            Return Nothing
        End If

        ' With both copies usable, the later observed time wins and ties go to the higher count,
        ' so restoring one older copy cannot lower the count.
        Return candidates.OrderByDescending(Function(item) item.MaximumObservedUtc).
                         ThenByDescending(Function(item) item.BillsUsedToday).
                         First()
    End Function

    ''' <summary>
    ''' Writes the file first, then the registry; an exception from either propagates to
    ''' TryReserveBill's catch.
    ''' </summary>
    Private Shared Sub SaveState(companyKey As String, state As DemoUsageState)
        Dim serialized = JsonSerializer.Serialize(state, JsonOptions)
        EncryptStringToFile(GetStateFilePath(companyKey), serialized, DataProtectionScope.CurrentUser)

        Dim protectedPayload = ProtectedData.Protect(
            Encoding.UTF8.GetBytes(serialized),
            RegistryEntropy,
            DataProtectionScope.CurrentUser)

        Using registryKey = Registry.CurrentUser.CreateSubKey(RegistryPath, writable:=True)
            registryKey.SetValue(
                GetRegistryValueName(companyKey),
                Convert.ToBase64String(protectedPayload),
                RegistryValueKind.String)
        End Using
    End Sub

    ''' <summary>
    ''' Rejects null, any other format version, a record for a different company and counts outside
    ''' 0 to 30.
    ''' </summary>
    Private Shared Function IsMatchingState(state As DemoUsageState, companyKey As String) As Boolean
        Return state IsNot Nothing AndAlso
               state.FormatVersion = 1 AndAlso
               String.Equals(state.CompanyKey, companyKey, StringComparison.OrdinalIgnoreCase) AndAlso
               state.BillsUsedToday >= 0 AndAlso
               state.BillsUsedToday <= MaximumBillsPerDay
    End Function

    Private Shared Function GetStateFilePath(companyKey As String) As String
        Dim folder = Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
            "root",
            "SyneNo 2",
            "Licensing")
        ' The file name reuses the hashed key, so one company's file and registry value share the
        ' same name.
        Return Path.Combine(folder, "demo-usage-" & GetRegistryValueName(companyKey) & ".dat")
    End Function

    Private Shared Function GetRegistryValueName(companyKey As String) As String
        ' Lowercase hex of SHA-256 over the UTF-8 key, always 64 characters, so the raw company ID
        ' never appears in names.
        Return Convert.ToHexString(SHA256.HashData(Encoding.UTF8.GetBytes(companyKey))).ToLowerInvariant()
    End Function

    ''' <summary>
    ''' Prefers the trimmed, lowercased company ID and falls back to the database name; if both are
    ''' empty the key is empty.
    ''' </summary>
    Private Shared Function GetCompanyKey(connection As User_Connection) As String
        If connection Is Nothing Then Return String.Empty

        Dim companyId = If(connection.Company_ID, String.Empty).Trim()
        If Not String.IsNullOrWhiteSpace(companyId) Then
            Return companyId.ToLowerInvariant()
        End If

        Return If(connection.Database, String.Empty).Trim().ToLowerInvariant()
    End Function

    ''' <summary>
    ''' Remaining is clamped at zero, so a count at or above 30 reports none left.
    ''' </summary>
    Private Shared Function Allowed(used As Integer) As SyneNoDemoUsageDecision
        Return New SyneNoDemoUsageDecision With {
            .IsAllowed = True,
            .BillsUsedToday = used,
            .BillsRemainingToday = Math.Max(0, MaximumBillsPerDay - used)
        }
    End Function

    Private Shared Function Blocked(message As String, used As Integer) As SyneNoDemoUsageDecision
        Return New SyneNoDemoUsageDecision With {
            .IsAllowed = False,
            .Message = message,
            .BillsUsedToday = used,
            .BillsRemainingToday = Math.Max(0, MaximumBillsPerDay - used)
        }
    End Function

    ''' <summary>
    ''' Persisted record shared by both copies; FormatVersion defaults to 1, so newly created
    ''' records pass IsMatchingState.
    ''' </summary>
    Private NotInheritable Class DemoUsageState
        Public Property FormatVersion As Integer = 1
        Public Property CompanyKey As String
        Public Property MaximumObservedUtc As DateTimeOffset
        Public Property LastBillUtc As DateTimeOffset?
        Public Property DayKey As String
        Public Property BillsUsedToday As Integer
    End Class
End Class
