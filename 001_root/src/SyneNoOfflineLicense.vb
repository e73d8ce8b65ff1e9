' Issues and verifies offline license files. A request is read and checked, then a payload is
' built that binds the license to a company and a machine and sets its validity window. The
' payload is serialized to camelCase JSON, signed with ECDSA P-256/SHA-256 by a persisted CNG key,
' and stored in an envelope as base64 together with its signature. Reading reverses this: the
' signature is checked against the embedded public key before the payload bytes are deserialized.
' Signing and reading share JsonOptions and that key. Format 1 payloads are machine-bound, while
' format 2 payloads are company-bound and have revision and status rules.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports System.Threading

''' <summary>
''' ReadRequest accepts this only at format 1 with the exact product code and a non-blank MachineId
''' and RequestNonce; those two values are trimmed and copied into the issued payload.
''' </summary>
Public NotInheritable Class SyneNoLicenseRequest
    Public Property FormatVersion As Integer = 1
    Public Property ProductCode As String
    Public Property MachineId As String
    Public Property BindingType As String
    Public Property ClientPublicKey As String
    Public Property CreatedUtc As DateTimeOffset
    Public Property RequestNonce As String
End Class

''' <summary>
''' CreateLicenseEnvelopeJson fills only the format 1 fields. BindingType, Revision, Status and
''' RegistrationDate are checked only for format 2. The payment, module and period fields are signed
''' and carried along but never validated in this class.
''' </summary>
Public NotInheritable Class SyneNoLicensePayload
    Public Property PreviousPeriods As LicenseCoveragePeriod()
    Public Property PeriodId As String
    Public Property RegistrationDate As DateTimeOffset
    Public Property Revision As Integer
    Public Property Status As String
    Public Property PaymentStatus As String
    Public Property Amount As Decimal
    Public Property Currency As String
    Public Property PaidAmount As Decimal
    Public Property PaymentMethod As String
    Public Property PaymentDate As DateTimeOffset?
    Public Property PaymentDocument As String
    Public Property Modules As String()
    Public Property IssuedBy As String
    Public Property Note As String
    Public Property FormatVersion As Integer = 1
    Public Property ProductCode As String
    Public Property LicenseId As String
    Public Property CompanyId As Integer
    Public Property CompanyGuid As String
    Public Property CompanyName As String
    Public Property DatabaseName As String
    Public Property MachineId As String
    Public Property BindingType As String
    Public Property IssuedUtc As DateTimeOffset
    Public Property ValidFromUtc As DateTimeOffset
    Public Property ValidUntilUtc As DateTimeOffset
    Public Property RequestNonce As String
End Class

''' <summary>
''' Payload is the base64 of the exact signed JSON bytes, and Signature is the base64 signature over
''' them. FormatVersion stays 1 for both payload formats, and reading requires that.
''' </summary>
Public NotInheritable Class SyneNoLicenseEnvelope
    Public Property FormatVersion As Integer = 1
    Public Property Algorithm As String
    Public Property Payload As String
    Public Property Signature As String
End Class

Public NotInheritable Class SyneNoOfflineLicense
    Public Const ProductCode As String = "syneno.hospitality"
    Public Const IssuerKeyName As String = "root.SyneNo.OfflineLicenseIssuer.v1"
    ''' <summary>
    ''' Written into every envelope and compared ordinally on read, so changing it makes files
    ''' already issued unreadable.
    ''' </summary>
    Public Const SignatureAlgorithm As String = "ECDSA-P256-SHA256"

    ''' <summary>
    ''' Public key blob used for every verification; SignPayload also refuses a stored signing key
    ''' whose exported public blob differs from it.
    ''' </summary>
    Private Const IssuerPublicKeyBase64 As String = "RUNTMSAAAADYEgcr1Nzox0Yw44cF1rpVjdnu3rd1aNNxi4SfrU0HKTlh/0lTSfTkJeQWJzSfLXyzzVEXpUUbSIuNN2fgrt9m"

    ''' <summary>
    ''' Shared by signing and reading, so names are written camelCase and read case-insensitively.
    ''' Verification runs on the decoded raw bytes, so a formatting change here alters future
    ''' signatures but cannot break the check on files already issued.
    ''' </summary>
    Private Shared ReadOnly JsonOptions As New JsonSerializerOptions With {
        .PropertyNamingPolicy = JsonNamingPolicy.CamelCase,
        .PropertyNameCaseInsensitive = True,
        .WriteIndented = True
    }

    ''' <summary>
    ''' Every member is Shared, so no instance is ever created.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' A blank path or missing file raises FileNotFoundException; a null result, wrong format,
    ''' wrong product code, or blank machine id or nonce raises InvalidDataException.
    ''' </summary>
    Public Shared Function ReadRequest(filePath As String) As SyneNoLicenseRequest
        If String.IsNullOrWhiteSpace(filePath) OrElse Not File.Exists(filePath) Then
            Throw New FileNotFoundException("Не е пронајден SyneNo license request фајлот.", filePath)
        End If
        Dim request = JsonSerializer.Deserialize(Of SyneNoLicenseRequest)(File.ReadAllText(filePath, Encoding.UTF8), JsonOptions)
        If request Is Nothing OrElse request.FormatVersion <> 1 OrElse
           Not String.Equals(request.ProductCode, ProductCode, StringComparison.Ordinal) OrElse
           String.IsNullOrWhiteSpace(request.MachineId) OrElse
           String.IsNullOrWhiteSpace(request.RequestNonce) Then
            Throw New InvalidDataException("License request фајлот не е валиден или не е за SyneNo 2.")
        End If
        Return request
    End Function

    ''' <summary>
    ''' Runs the same argument checks as CreateLicenseEnvelopeJson, plus the output path check, so
    ''' bad input fails before any signing. The file is written only after signing succeeds. It
    ''' always issues under the default product code because issuedProductCode is not passed.
    ''' </summary>
    Public Shared Function IssueLicense(request As SyneNoLicenseRequest, companyId As Integer, companyGuid As String, companyName As String, databaseName As String, validUntilLocalDate As Date, outputPath As String) As SyneNoLicensePayload
        If request Is Nothing Then Throw New ArgumentNullException(NameOf(request))
        If companyId <= 0 Then Throw New ArgumentOutOfRangeException(NameOf(companyId))
        If String.IsNullOrWhiteSpace(companyGuid) Then Throw New ArgumentException("Фирмата нема GUID.", NameOf(companyGuid))
        If String.IsNullOrWhiteSpace(databaseName) Then Throw New ArgumentException("Фирмата нема база.", NameOf(databaseName))
        ' Compares whole dates, so expiring today is allowed because the license covers the rest
        ' of that local day.
        If validUntilLocalDate.Date < Date.Today Then Throw New InvalidOperationException("Не може да се издаде веќе истечена лиценца.")
        If String.IsNullOrWhiteSpace(outputPath) Then Throw New ArgumentException("Потребна е патека за лиценцата.", NameOf(outputPath))

        Dim issuedPayload As SyneNoLicensePayload = Nothing
        Dim envelopeJson = CreateLicenseEnvelopeJson(request, companyId, companyGuid, companyName, databaseName, validUntilLocalDate, issuedPayload)
        ' A bare file name has an empty directory part, so creation is skipped and the file is
        ' written relative to the current directory.
        Dim folder = Path.GetDirectoryName(outputPath)
        If Not String.IsNullOrWhiteSpace(folder) Then
            Directory.CreateDirectory(folder)
        End If
        File.WriteAllText(outputPath, envelopeJson, New UTF8Encoding(False))
        Return issuedPayload
    End Function

    ''' <summary>
    ''' Builds, signs and serializes a format 1 machine-bound payload. issuedPayload is assigned
    ''' only after SignPayload returns, so if anything throws, the caller's variable keeps its
    ''' earlier value. diagnosticLog receives SignPayload's retry notices.
    ''' </summary>
    Public Shared Function CreateLicenseEnvelopeJson(
        request As SyneNoLicenseRequest,
        companyId As Integer,
        companyGuid As String,
        companyName As String,
        databaseName As String,
        validUntilLocalDate As Date,
        ByRef issuedPayload As SyneNoLicensePayload,
        Optional diagnosticLog As Action(Of String, Exception) = Nothing,
        Optional issuedProductCode As String = ProductCode) As String

        If request Is Nothing Then Throw New ArgumentNullException(NameOf(request))
        If companyId <= 0 Then Throw New ArgumentOutOfRangeException(NameOf(companyId))
        If String.IsNullOrWhiteSpace(companyGuid) Then Throw New ArgumentException("Фирмата нема GUID.", NameOf(companyGuid))
        If String.IsNullOrWhiteSpace(databaseName) Then Throw New ArgumentException("Фирмата нема база.", NameOf(databaseName))
        If validUntilLocalDate.Date < Date.Today Then Throw New InvalidOperationException("Не може да се издаде веќе истечена лиценца.")
        ' Only the class constant or one other literal code may be issued, while
        ' ReadAndVerifyLicenseJson accepts only the constant.
        If issuedProductCode <> ProductCode AndAlso issuedProductCode <> "magmat.material" Then Throw New ArgumentException("Непознат производ за дозвола.")

        ' Captured once so that IssuedUtc and ValidFromUtc derive from the same instant.
        Dim issuedUtc = DateTimeOffset.UtcNow
        ' Gives the last tick of the chosen local day, 23:59:59.9999999, which is then converted
        ' to UTC; in a zone at UTC+2 it becomes 21:59:59.9999999 UTC on the same day.
        Dim validUntilLocal = DateTime.SpecifyKind(validUntilLocalDate.Date.AddDays(1).AddTicks(-1), DateTimeKind.Local)
        Dim payload As New SyneNoLicensePayload With {
            .ProductCode = issuedProductCode,
            .LicenseId = $"CM-{companyId:D6}-{Guid.NewGuid():N}",
            .CompanyId = companyId,
            .CompanyGuid = companyGuid.Trim(),
            .CompanyName = (If(companyName, String.Empty)).Trim(),
            .DatabaseName = databaseName.Trim(),
            .MachineId = request.MachineId.Trim(),
            .BindingType = (If(request.BindingType, String.Empty)).Trim(),
            .IssuedUtc = issuedUtc,
            .ValidFromUtc = issuedUtc.AddMinutes(-5),
            .ValidUntilUtc = New DateTimeOffset(validUntilLocal).ToUniversalTime(),
            .RequestNonce = request.RequestNonce.Trim()
        }

        ' These exact bytes are both signed and stored; verification checks them byte for byte, so
        ' they must not be reserialized between signing and storing.
        Dim payloadBytes = JsonSerializer.SerializeToUtf8Bytes(payload, JsonOptions)
        Dim signature = SignPayload(payloadBytes, diagnosticLog)

        Dim envelope As New SyneNoLicenseEnvelope With {
            .Algorithm = SignatureAlgorithm,
            .Payload = Convert.ToBase64String(payloadBytes),
            .Signature = Convert.ToBase64String(signature)
        }
        issuedPayload = payload
        Return JsonSerializer.Serialize(envelope, JsonOptions)
    End Function

    ''' <summary>
    ''' Signs a caller-built format 2 company payload as it is, with no log for key retries. The
    ''' comparison of RegistrationDate with Nothing tests against the default DateTimeOffset, so an
    ''' unset date is rejected.
    ''' </summary>
    Public Shared Function CreateCompanyLicenseEnvelope(payload As SyneNoLicensePayload) As String
        If payload Is Nothing OrElse payload.FormatVersion <> 2 OrElse payload.BindingType <> "company" OrElse
            String.IsNullOrWhiteSpace(payload.CompanyGuid) OrElse payload.Revision < 1 OrElse
            payload.ValidUntilUtc <= payload.ValidFromUtc OrElse payload.RegistrationDate = Nothing OrElse
            String.IsNullOrWhiteSpace(payload.LicenseId) OrElse String.IsNullOrWhiteSpace(payload.ProductCode) Then
            Throw New InvalidDataException("Невалидни услови за фирмена лиценца.")
        End If
        Dim bytes = JsonSerializer.SerializeToUtf8Bytes(payload, JsonOptions), envelope = New SyneNoLicenseEnvelope With {.Algorithm = SignatureAlgorithm, .Payload = Convert.ToBase64String(bytes), .Signature = Convert.ToBase64String(SignPayload(bytes, Nothing))}
        Return JsonSerializer.Serialize(envelope, JsonOptions)
    End Function

    ''' <summary>
    ''' Opens the named persisted key in the platform crypto provider and rejects it unless its
    ''' public blob matches the embedded one. It then signs with SHA-256 and verifies the result
    ''' with the embedded key before returning it, so a key that signs wrongly never produces a
    ''' license. The key is reopened on each attempt.
    ''' </summary>
    Private Shared Function SignPayload(payloadBytes As Byte(), diagnosticLog As Action(Of String, Exception)) As Byte()
        Const MaxAttempts = 5
        ' Only the one HResult filtered below leads to another attempt; any other exception
        ' escapes on the first attempt.
        For attempt = 1 To MaxAttempts
            Try
                Using key = CngKey.Open(IssuerKeyName, CngProvider.MicrosoftPlatformCryptoProvider)
                    Using signer As New ECDsaCng(key)
                        ' Compares the stored key's public half with the embedded blob, so a
                        ' different key stored under the same name is refused.
                        If Not FixedTimeEquals(Convert.ToBase64String(key.Export(CngKeyBlobFormat.EccPublicBlob)), IssuerPublicKeyBase64) Then
                            Throw New CryptographicException("TPM issuer клучот не одговара на јавниот SyneNo клуч.")
                        End If
                        signer.HashAlgorithm = CngAlgorithm.Sha256
                        Dim signature = signer.SignData(payloadBytes)
                        ' Runs the same verification a reader will later run on this signature.
                        Using publicKey = CngKey.Import(Convert.FromBase64String(IssuerPublicKeyBase64), CngKeyBlobFormat.EccPublicBlob), verifier As New ECDsaCng(publicKey)
                            verifier.HashAlgorithm = CngAlgorithm.Sha256
                            If Not verifier.VerifyData(payloadBytes, signature) Then Throw New CryptographicException("Дигиталниот потпис на SyneNo лиценцата не е валиден.")
                        End Using
                        Return signature
                    End Using
                End Using
            Catch ex As CryptographicException When ex.HResult = -2146893802
                ' A failing log callback is swallowed so it cannot interrupt the retries.
                Try
                    diagnosticLog?.Invoke($"SyneNo issuer key unavailable. Attempt={attempt}/{MaxAttempts}; WindowsUser={Environment.UserDomainName}\{Environment.UserName}; HResult=0x{ex.HResult:X8}.", ex)
                Catch
                End Try
                ' On the fifth attempt this throws from inside the catch with the original
                ' exception attached, so no sleep follows it.
                If attempt = MaxAttempts Then Throw New CryptographicException("Клучот за потпишување на root Manager не е достапен по 5 обиди. Повторно отвори root Manager со Windows корисникот што го поседува клучот. Проблемот е на администраторскиот компјутер.", ex)
            End Try
            ' Linear backoff: 200 ms after attempt 1, rising to 800 ms after attempt 4, for at
            ' most 2 seconds of waiting in total.
            Thread.Sleep(200 * attempt)
        Next
        Throw New CryptographicException("Клучот за потпишување на root Manager не е достапен.")
    End Function

    ''' <summary>
    ''' A blank path or missing file raises FileNotFoundException; all other checks belong to
    ''' ReadAndVerifyLicenseJson.
    ''' </summary>
    Public Shared Function ReadAndVerifyLicense(filePath As String) As SyneNoLicensePayload
        If String.IsNullOrWhiteSpace(filePath) OrElse Not File.Exists(filePath) Then
            Throw New FileNotFoundException("Не е пронајдена SyneNo лиценца.", filePath)
        End If
        Return ReadAndVerifyLicenseJson(File.ReadAllText(filePath, Encoding.UTF8))
    End Function

    ''' <summary>
    ''' Checks the envelope shape, decodes both fields and verifies the signature over the raw
    ''' payload bytes before deserializing anything, so unsigned content is never parsed. No
    ''' comparison with the current time happens here. For format 2, ValidFromUtc and ValidUntilUtc
    ''' are checked only for their order.
    ''' </summary>
    Public Shared Function ReadAndVerifyLicenseJson(envelopeJson As String) As SyneNoLicensePayload
        If String.IsNullOrWhiteSpace(envelopeJson) Then Throw New InvalidDataException("SyneNo лиценцата е празна.")
        Dim envelope = JsonSerializer.Deserialize(Of SyneNoLicenseEnvelope)(envelopeJson, JsonOptions)
        If envelope Is Nothing OrElse envelope.FormatVersion <> 1 OrElse
           Not String.Equals(envelope.Algorithm, SignatureAlgorithm, StringComparison.Ordinal) OrElse
           String.IsNullOrWhiteSpace(envelope.Payload) OrElse
           String.IsNullOrWhiteSpace(envelope.Signature) Then
            Throw New InvalidDataException("SyneNo лиценцата има непознат формат.")
        End If

        Dim payloadBytes As Byte()
        Dim signatureBytes As Byte()
        ' Malformed base64 in either field surfaces as InvalidDataException rather than
        ' FormatException.
        Try
            payloadBytes = Convert.FromBase64String(envelope.Payload)
            signatureBytes = Convert.FromBase64String(envelope.Signature)
        Catch ex As FormatException
            Throw New InvalidDataException("SyneNo лиценцата содржи невалидни податоци.", ex)
        End Try

        Using publicKey = CngKey.Import(Convert.FromBase64String(IssuerPublicKeyBase64), CngKeyBlobFormat.EccPublicBlob)
            Using verifier As New ECDsaCng(publicKey)
                verifier.HashAlgorithm = CngAlgorithm.Sha256
                If Not verifier.VerifyData(payloadBytes, signatureBytes) Then
                    Throw New CryptographicException("Дигиталниот потпис на SyneNo лиценцата не е валиден.")
                End If
            End Using
        End Using

        Dim payload = JsonSerializer.Deserialize(Of SyneNoLicensePayload)(payloadBytes, JsonOptions)
        ' Both formats need the exact product constant, a LicenseId and a CompanyGuid; only format
        ' 1 also needs a MachineId.
        If payload Is Nothing OrElse (payload.FormatVersion <> 1 AndAlso payload.FormatVersion <> 2) OrElse
           Not String.Equals(payload.ProductCode, ProductCode, StringComparison.Ordinal) OrElse
           String.IsNullOrWhiteSpace(payload.LicenseId) OrElse
           (payload.FormatVersion = 1 AndAlso String.IsNullOrWhiteSpace(payload.MachineId)) OrElse
           String.IsNullOrWhiteSpace(payload.CompanyGuid) Then
            Throw New InvalidDataException("Потпишаната SyneNo лиценца нема задолжителни податоци.")
        End If
        If payload.FormatVersion = 2 Then
            Dim companyGuid = Guid.Empty
            ' Format 2 also needs company binding, a revision of 1 or more, a CompanyGuid that
            ' parses as a GUID, ValidUntilUtc after ValidFromUtc, and one of four exact lowercase
            ' statuses. A suspended or cancelled license is still returned, leaving Status for the
            ' caller to act on.
            If payload.BindingType <> "company" OrElse payload.Revision < 1 OrElse Not Guid.TryParse(payload.CompanyGuid, companyGuid) OrElse (payload.ValidUntilUtc <= payload.ValidFromUtc) OrElse (
                payload.Status <> "active" AndAlso payload.Status <> "trial" AndAlso payload.Status <> "suspended" AndAlso payload.Status <> "cancelled") Then
                Throw New InvalidDataException("Невалидна фирмена лиценца.")
            End If
        End If
        Return payload
    End Function

    ''' <summary>
    ''' Treats null as empty, returns false at once when the UTF-8 byte lengths differ, and
    ''' otherwise compares the bytes in constant time.
    ''' </summary>
    Private Shared Function FixedTimeEquals(left As String, right As String) As Boolean
        Dim leftBytes = Encoding.UTF8.GetBytes(If(left, String.Empty)), rightBytes = Encoding.UTF8.GetBytes(If(right, String.Empty))
        Return leftBytes.Length = rightBytes.Length AndAlso CryptographicOperations.FixedTimeEquals(leftBytes, rightBytes)
    End Function
End Class
