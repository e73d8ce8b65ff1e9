' Builds, checks and validates a monthly payroll contribution report. The report has a header
' (MpinCalculation), per-employee rows (MpinCalculationSt) and per-employee detail rows.
' MpinHelper sums the employee rows into the header totals and count, checks identity numbers and
' writes an XSD describing the expected XML. MpinXmlValidator reads XML through a
' schema-validating reader and collects every reported problem into a list that it keeps between
' calls and clears at the start of each run. MpinGovernmentValidator checks the object model
' itself (required fields, code lists, ranges, and header totals against the rows) and returns or
' throws the messages. Running CalculateTotals before MpinGovernmentValidator keeps the header
' totals and BrojVraboteni consistent with the rows.
Imports System.Xml.Serialization
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.Schema

''' <summary>
''' Only shared members with no fields, so nothing here keeps data between calls.
''' </summary>
Public Class MpinHelper

    ' Пресметка на вкупни износи за сите вработени
    Public Shared Sub CalculateTotals(mpinData As MpinCalculation)
        ' All fifteen running sums start at zero, so an empty employee list leaves every header
        ' total and BrojVraboteni at 0. mpinData, its MpinCalculationSt list and every entry in it
        ' must be non-Nothing, since each is dereferenced without a check.
        Dim totalBrutoIznos As Decimal = 0
        Dim totalZadPIOIznos As Decimal = 0
        Dim totalDopPIOIznos As Decimal = 0
        Dim totalZadFZOIznos As Decimal = 0
        Dim totalDopFZOIznos As Decimal = 0
        Dim totalZadPovredaRabIznos As Decimal = 0
        Dim totalDopPovredaRabIznos As Decimal = 0
        Dim totalZadVrabotuvanjeIznos As Decimal = 0
        Dim totalDopVrabotuvanjeIznos As Decimal = 0
        Dim totalZadBenefStazIznos As Decimal = 0
        Dim totalDopBenefStazIznos As Decimal = 0
        Dim totalPersonalenDanokIznos As Decimal = 0
        Dim totalNetoIznos As Decimal = 0
        Dim totalEfektivnoNetoIznos As Decimal = 0
        Dim totalDanocnoOslobIznos As Decimal = 0

        ' Собиране на вкупни износи од сите вработени
        For Each employee As MpinCalculationSt In mpinData.MpinCalculationSt
            ' Sums are plain Decimal additions with no rounding. They add the rows in the same
            ' order as the Sum calls in ValidateTotals, so as long as the rows do not change
            ' afterwards, the header written here passes that comparison.
            totalBrutoIznos += employee.BrutoIznosVkVrab
            totalZadPIOIznos += employee.ZadPIOIznosVkVrab
            totalDopPIOIznos += employee.DopPIOIznosVkVrab
            totalZadFZOIznos += employee.ZadFZOIznosVkVrab
            totalDopFZOIznos += employee.DopFZOIznosVkVrab
            totalZadPovredaRabIznos += employee.ZadPovredaRabIznosVkVrab
            totalDopPovredaRabIznos += employee.DopPovredaRabIznosVkVrab
            totalZadVrabotuvanjeIznos += employee.ZadVrabotuvanjeIznosVkVrab
            totalDopVrabotuvanjeIznos += employee.DopVrabotuvanjeIznosVkVrab
            totalZadBenefStazIznos += employee.ZadBenefStazIznosVkVrab
            totalDopBenefStazIznos += employee.DopBenefStazIznosVkVrab
            totalPersonalenDanokIznos += employee.PersonalenDanokIznosVkVrab
            totalNetoIznos += employee.NetoIznosVkVrab
            totalEfektivnoNetoIznos += employee.EfektivnoNetoIznosVkVrab
            totalDanocnoOslobIznos += employee.DanocnoOslobIznosVkVrab
        Next

        ' Ажурирање на вкупните износи
        mpinData.BrutoIznosVk = totalBrutoIznos
        ' Each header total is replaced rather than accumulated, so the method can be re-run after
        ' rows change. BrojVraboteni is then set to the list count, which is exactly what
        ' MpinGovernmentValidator compares it with.
        mpinData.ZadPIOIznosVk = totalZadPIOIznos
        mpinData.DopPIOIznosVk = totalDopPIOIznos
        mpinData.ZadFZOIznosVk = totalZadFZOIznos
        mpinData.DopFZOIznosVk = totalDopFZOIznos
        mpinData.ZadPovredaRabIznosVk = totalZadPovredaRabIznos
        mpinData.DopPovredaRabIznosVk = totalDopPovredaRabIznos
        mpinData.ZadVrabotuvanjeIznosVk = totalZadVrabotuvanjeIznos
        mpinData.DopVrabotuvanjeIznosVk = totalDopVrabotuvanjeIznos
        mpinData.ZadBenefStazIznosVk = totalZadBenefStazIznos
        mpinData.DopBenefStazIznosVk = totalDopBenefStazIznos
        mpinData.PersonalenDanokIznosVk = totalPersonalenDanokIznos
        mpinData.NetoIznosVk = totalNetoIznos
        mpinData.EfektivnoNetoIznosVk = totalEfektivnoNetoIznos
        mpinData.DanocnoOslobIznosVk = totalDanocnoOslobIznos

        ' Ажурирање на бројот на вработени
        mpinData.BrojVraboteni = mpinData.MpinCalculationSt.Count
    End Sub

    ' Валидација на ЕМБГ
    Public Shared Function ValidateEmbg(embg As String) As Boolean
        ' Accepts only a string of exactly thirteen characters that are all digits. Nothing, empty
        ' or whitespace input returns False before the length check. No checksum or date part is
        ' checked, so any thirteen digits pass; for example, "1234567890123" returns True.
        If String.IsNullOrWhiteSpace(embg) Then Return False

        ' ЕМБГ мора да биде 13 цифри
        If embg.Length <> 13 Then Return False

        ' Проверка дали сите карактери се цифри
        For Each c In embg
            ' Char.IsDigit is true for any Unicode decimal digit, not only ASCII 0-9, so digits
            ' from other scripts also pass this loop.
            If Not Char.IsDigit(c) Then Return False
        Next

        If embg = "8888888888888" Then
        End If

        Return True
    End Function

    ' Форматирање на датуми за XML во формат YYYY-MM-DD
    Public Shared Function FormatDateForXml(dateValue As DateTime) As String
        ' Produces a four-digit year, zero-padded month and day joined by hyphens; the time-of-day
        ' portion of dateValue is dropped.
        Return dateValue.ToString("yyyy-MM-dd")
    End Function

    ' Kreiranje na XSD datoteka za validacija na XML sodrzhina
    Public Shared Sub CreateTestXsdFile(filePath As String)
        ' XSD shema za MPIN dokument
        Dim xsdContent As String = "<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>" &
            "<xs:schema version=""1.0"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">" &
            "  <xs:element name=""MpinCalculation"" type=""mpnCalculation""/>" &
            "  <xs:complexType name=""mpnCalculation"">" &
            "    <xs:sequence>" &
            "      <xs:element name=""EdbIsplatitel"" type=""xs:string""/>" &
            "      <xs:element name=""SifraVidObvrznik"" type=""xs:string""/>" &
            "      <xs:element name=""VoImeNaObvrznikEdb"" type=""xs:string"" minOccurs=""0""/>" &
            "      <xs:element name=""SifraVidObvrska"" type=""xs:string""/>" &
            "      <xs:element name=""MesecPridonesi"" type=""xs:string""/>" &
            "      <xs:element name=""GodinaPridonesi"" type=""xs:int""/>" &
            "      <xs:element name=""BrojVraboteni"" type=""xs:int""/>" &
            "      <xs:element name=""BrutoIznosVk"" type=""xs:decimal""/>" &
            "      <xs:element name=""ZadPIOIznosVk"" type=""xs:decimal""/>" &
            "      <xs:element name=""DopPIOIznosVk"" type=""xs:decimal""/>" &
            "      <xs:element name=""ZadFZOIznosVk"" type=""xs:decimal""/>" &
            "      <xs:element name=""DopFZOIznosVk"" type=""xs:decimal""/>" &
            "      <xs:element name=""ZadPovredaRabIznosVk"" type=""xs:decimal""/>" &
            "      <xs:element name=""DopPovredaRabIznosVk"" type=""xs:decimal""/>" &
            "      <xs:element name=""ZadVrabotuvanjeIznosVk"" type=""xs:decimal""/>" &
            "      <xs:element name=""DopVrabotuvanjeIznosVk"" type=""xs:decimal""/>" &
            "      <xs:element name=""ZadBenefStazIznosVk"" type=""xs:decimal""/>" &
            "      <xs:element name=""DopBenefStazIznosVk"" type=""xs:decimal""/>" &
            "      <xs:element name=""PersonalenDanokIznosVk"" type=""xs:decimal""/>" &
            "      <xs:element name=""NetoIznosVk"" type=""xs:decimal""/>" &
            "      <xs:element name=""EfektivnoNetoIznosVk"" type=""xs:decimal""/>" &
            "      <xs:element name=""DanocnoOslobIznosVk"" type=""xs:decimal""/>" &
            "      <xs:element name=""Zabeleska"" type=""xs:string"" minOccurs=""0""/>" &
            "      <xs:element name=""MpinCalculationSt"" type=""mpnCalculationSt"" maxOccurs=""unbounded""/>" &
            "    </xs:sequence>" &
            "  </xs:complexType>" &
            "  <xs:complexType name=""mpnCalculationSt"">" &
            "    <xs:sequence>" &
            "      <xs:element name=""RedenBroj"" type=""xs:int""/>" &
            "      <xs:element name=""VrabotenEmbg"" type=""xs:string""/>" &
            "      <xs:element name=""SifraOpstina"" type=""xs:string""/>" &
            "      <xs:element name=""TransakciskaSmetka"" type=""xs:string""/>" &
            "      <xs:element name=""DenoviStazVkVrab"" type=""xs:int""/>" &
            "      <xs:element name=""BrutoIznosVkVrab"" type=""xs:decimal""/>" &
            "      <xs:element name=""ZadPIOIznosVkVrab"" type=""xs:decimal""/>" &
            "      <xs:element name=""DopPIOIznosVkVrab"" type=""xs:decimal""/>" &
            "      <xs:element name=""ZadFZOIznosVkVrab"" type=""xs:decimal""/>" &
            "      <xs:element name=""DopFZOIznosVkVrab"" type=""xs:decimal""/>" &
            "      <xs:element name=""ZadPovredaRabIznosVkVrab"" type=""xs:decimal""/>" &
            "      <xs:element name=""DopPovredaRabIznosVkVrab"" type=""xs:decimal""/>" &
            "      <xs:element name=""ZadVrabotuvanjeIznosVkVrab"" type=""xs:decimal""/>" &
            "      <xs:element name=""DopVrabotuvanjeIznosVkVrab"" type=""xs:decimal""/>" &
            "      <xs:element name=""ZadBenefStazIznosVkVrab"" type=""xs:decimal""/>" &
            "      <xs:element name=""DopBenefStazIznosVkVrab"" type=""xs:decimal""/>" &
            "      <xs:element name=""PersonalenDanokIznosVkVrab"" type=""xs:decimal""/>" &
            "      <xs:element name=""NetoIznosVkVrab"" type=""xs:decimal""/>" &
            "      <xs:element name=""EfektivnoNetoIznosVkVrab"" type=""xs:decimal""/>" &
            "      <xs:element name=""DanocnoOslobIznosVkVrab"" type=""xs:decimal""/>" &
            "      <xs:element name=""RabotniCasoviVkVrab"" type=""xs:decimal""/>" &
            "      <xs:element name=""MpinCalculationStDetail"" type=""mpnCalculationStDetail"" maxOccurs=""unbounded""/>" &
            "    </xs:sequence>" &
            "  </xs:complexType>" &
            "  <xs:complexType name=""mpnCalculationStDetail"">" &
            "    <xs:sequence>" &
            "      <xs:element name=""RedenBroj"" type=""xs:int""/>" &
            "      <xs:element name=""SifraRabotenOdnos"" type=""xs:string""/>" &
            "      <xs:element name=""BrojDogovor"" type=""xs:string"" minOccurs=""0""/>" &
            "      <xs:element name=""DatumPocetok"" type=""xs:string"" minOccurs=""0""/>" &
            "      <xs:element name=""DatumZavrsuvanje"" type=""xs:string"" minOccurs=""0""/>" &
            "      <xs:element name=""DenoviStaz"" type=""xs:int""/>" &
            "      <xs:element name=""SifraTipRabotenCas"" type=""xs:string""/>" &
            "      <xs:element name=""SifraDvizenje"" type=""xs:string"" minOccurs=""0""/>" &
            "      <xs:element name=""SifraPodracnoZdravstvo"" type=""xs:string"" minOccurs=""0""/>" &
            "      <xs:element name=""SifraOsloboduvanje"" type=""xs:string"" minOccurs=""0""/>" &
            "      <xs:element name=""NadlezenOrganEdb"" type=""xs:string"" minOccurs=""0""/>" &
            "      <xs:element name=""BrojCasovi"" type=""xs:int""/>" &
            "      <xs:element name=""BrutoIznos"" type=""xs:decimal""/>" &
            "    </xs:sequence>" &
            "  </xs:complexType>" &
            "</xs:schema>"

        ' The schema declares no target namespace, so instance elements must be unqualified.
        ' xs:sequence fixes element order, so XML must list fields exactly in the order above.
        ' Elements without minOccurs must occur once, and the two unbounded lists still require at
        ' least one employee row and one detail row. WriteAllText replaces any existing file at
        ' filePath, and Encoding.UTF8 writes a byte-order mark first.
        File.WriteAllText(filePath, xsdContent, Encoding.UTF8)
    End Sub
End Class

' Validator klasa za validacija na generiran XML spored XSD shema
Public Class MpinXmlValidator
    ''' <summary>
    ''' Shared by all public methods of one instance: ValidateXml clears it on entry and the
    ''' callback appends to it. The list therefore reflects only the most recent call, and one
    ''' instance should not validate two documents at the same time.
    ''' </summary>
    Private validationErrors As New List(Of String)()

    ' Validacija na XML sodrzhina spored XSD shema
    Public Function ValidateXml(xmlContent As String, xsdSchemaPath As String) As Boolean
        ' Clearing first keeps errors from a previous document out of this one; every error path
        ' in this class either passes through here or clears the list itself.
        validationErrors.Clear()

        Try
            ' Kreiranje na XmlReaderSettings so XSD shema
            Dim settings As New XmlReaderSettings()
            settings.ValidationType = ValidationType.Schema
            ' Passing Nothing takes the namespace from the schema file itself. A missing or
            ' malformed schema file throws here and lands in the Catch below.
            settings.Schemas.Add(Nothing, xsdSchemaPath)
            ' With a handler attached, validation problems are reported to ValidationCallback
            ' instead of being thrown. Reading therefore continues, and every reported problem is
            ' collected rather than only the first.
            AddHandler settings.ValidationEventHandler, AddressOf ValidationCallback

            ' Validacija na XML sodrzhina
            Using reader As XmlReader = XmlReader.Create(New StringReader(xmlContent), settings)
                ' The body is empty because reading alone drives validation: each Read advances
                ' one node and raises callbacks for it. XML that is not well-formed still throws
                ' an XmlException here, which ends reading early.
                Do
                    ' Samo citame za validacija
                Loop While reader.Read()
            End Using

            ' Proverka dali ima greski
            If validationErrors.Count = 0 Then
                ' Results go to the console as well as the Boolean; the collected messages stay
                ' available through GetValidationErrors.
                Console.WriteLine("XML документот е валиден според XSD шемата.")
                Return True
            Else
                Console.WriteLine("XML документот не е валиден. Најдени се грешки:")
                For Each errorMsg In validationErrors
                    Console.WriteLine("  - " & errorMsg)
                Next
                Return False
            End If

        Catch ex As Exception
            ' The exception becomes one entry added after any callback messages already collected.
            ' Unlike the branch above, nothing is printed to the console.
            validationErrors.Add("Исклучок при валидација: " & ex.Message)
            Return False
        End Try
    End Function

    ' Callback za validacija gresha
    Private Sub ValidationCallback(sender As Object, e As ValidationEventArgs)
        ' Severity stays empty for any value other than Error or Warning. Any message reaching
        ' this callback makes ValidateXml return False, whatever its severity. Line and position
        ' refer to the text passed to ValidateXml.
        Dim severity As String = ""
        Select Case e.Severity
            Case XmlSeverityType.Error
                severity = "Грешка"
            Case XmlSeverityType.Warning
                severity = "Предупредување"
        End Select
        validationErrors.Add($"{severity} на линија {e.Exception.LineNumber}, позиција {e.Exception.LinePosition}: {e.Message}")
    End Sub

    ' Vrakjanje lista so validacija gresha
    Public Function GetValidationErrors() As List(Of String)
        ' Returns the instance's own list, not a copy. A caller holding it sees it cleared and
        ' refilled by the next validation call, and can also change what this validator holds.
        Return validationErrors
    End Function

    ' Validacija koristejki XML datoteka
    Public Function ValidateXmlFile(xmlFilePath As String, xsdSchemaPath As String) As Boolean
        ' The file is decoded as UTF-8 text before the reader sees it. Read errors such as a
        ' missing file land in the Catch; problems during validation are handled inside
        ' ValidateXml and come back as False.
        Try
            Dim xmlContent As String = File.ReadAllText(xmlFilePath, Encoding.UTF8)
            Return ValidateXml(xmlContent, xsdSchemaPath)
        Catch ex As Exception
            ' This path never reaches the Clear in ValidateXml, so entries from an earlier call
            ' are cleared here.
            validationErrors.Clear()
            validationErrors.Add("Грешка при читање на XML датотеката: " & ex.Message)
            Return False
        End Try
    End Function

    ' Validacija na MpinCalculation objekt
    Public Function ValidateMpinObject(mpinData As MpinCalculation, xsdSchemaPath As String) As Boolean
        Try
            ' Generiranje XML od objektot
            Dim generator As New MpinXmlGenerator()
            ' The object is serialised to XML text first, so line numbers in messages refer to
            ' that generated text. An exception while generating skips ValidateXml, which is why
            ' the Catch clears the list itself.
            Dim xmlContent As String = generator.GenerateXml(mpinData)

            ' Validacija na generiraniot XML
            Return ValidateXml(xmlContent, xsdSchemaPath)
        Catch ex As Exception
            validationErrors.Clear()
            validationErrors.Add("Грешка при валидација на објект: " & ex.Message)
            Return False
        End Try
    End Function
End Class

''' <summary>
''' Checks an MPIN object against business rules rather than the schema, gathering all problems as
''' messages instead of stopping at the first.
''' </summary>
Public Class MpinGovernmentValidator
    Public Function Validate(mpin As MpinCalculation, Optional profile As MpinXmlProfile = MpinXmlProfile.FileSubmission) As List(Of String)
        ' Errors accumulate in order: header fields, code lists, period, row count, totals, then
        ' each row with its details. Only a Nothing argument returns early.
        Dim errors As New List(Of String)()

        If mpin Is Nothing Then
            errors.Add("MPIN calculation is required.")
            Return errors
        End If

        ' Require treats Nothing, empty and whitespace-only values as missing. The code-list and
        ' month checks below run regardless, so a missing SifraVidObvrznik or MesecPridonesi can
        ' produce a second message.
        Require(errors, mpin.EdbIsplatitel, "EdbIsplatitel")
        Require(errors, mpin.SifraVidObvrznik, "SifraVidObvrznik")
        Require(errors, mpin.SifraVidObvrska, "SifraVidObvrska")
        Require(errors, mpin.MesecPridonesi, "MesecPridonesi")

        If Not SalaryCodeLists.ContainsCode(SalaryCodeLists.VidObvrzniciCodes, mpin.SifraVidObvrznik) Then
            errors.Add($"Invalid SifraVidObvrznik: {mpin.SifraVidObvrznik}")
        End If

        If Not SalaryCodeLists.VidObvrskiCodes.Contains(TrimValue(mpin.SifraVidObvrska)) Then
            errors.Add($"Invalid SifraVidObvrska: {mpin.SifraVidObvrska}")
        End If

        Dim month As Integer
        ' Integer.TryParse accepts "1" as well as "01", plus surrounding spaces, so the two-digit
        ' wording in the message is not enforced. "00", "13" and non-numeric text fail.
        If Not Integer.TryParse(mpin.MesecPridonesi, month) OrElse month < 1 OrElse month > 12 Then
            errors.Add("MesecPridonesi must be between 01 and 12.")
        End If

        ' For example, 1999 and 2101 are reported, while 2000 and 2100 pass.
        If mpin.GodinaPridonesi < 2000 OrElse mpin.GodinaPridonesi > 2100 Then
            errors.Add("GodinaPridonesi is outside supported range.")
        End If

        ' A Nothing list is treated as empty, so it yields the at-least-one message instead of an
        ' exception. Nothing entries still count toward items.Count, so BrojVraboteni must include
        ' them to match.
        Dim items = If(mpin.MpinCalculationSt, New List(Of MpinCalculationSt)())
        If items.Count = 0 Then
            errors.Add("At least one MpinCalculationSt item is required.")
        End If

        If mpin.BrojVraboteni <> items.Count Then
            errors.Add("BrojVraboteni does not match MpinCalculationSt count.")
        End If

        ' Nothing entries are filtered out before summing so the totals check cannot fail on them;
        ' ValidateItem reports them separately in the loop below.
        ValidateTotals(mpin, items.Where(Function(i) i IsNot Nothing).ToList(), errors)

        For Each item In items
            ValidateItem(item, errors)
        Next

        Return errors
    End Function

    ''' <summary>
    ''' Throws one InvalidOperationException whose message joins every error with a newline, and
    ''' returns silently when there are none.
    ''' </summary>
    Public Sub EnsureValid(mpin As MpinCalculation, Optional profile As MpinXmlProfile = MpinXmlProfile.FileSubmission)
        Dim errors = Validate(mpin, profile)
        If errors.Count > 0 Then
            Throw New InvalidOperationException(String.Join(Environment.NewLine, errors))
        End If
    End Sub

    Private Shared Sub ValidateItem(item As MpinCalculationSt, errors As List(Of String))
        If item Is Nothing Then
            errors.Add("MpinCalculationSt item is empty.")
            Return
        End If

        ' Messages are keyed by RedenBroj, so duplicate row numbers make messages ambiguous but
        ' are not themselves reported.
        Dim prefix = $"Employee row {item.RedenBroj}: "
        If Not MpinHelper.ValidateEmbg(item.VrabotenEmbg) Then
            errors.Add(prefix & $"invalid VrabotenEmbg: {item.VrabotenEmbg}")
        End If

        If Not SalaryCodeLists.ContainsCode(SalaryCodeLists.OpstiniCodes, item.SifraOpstina) Then
            errors.Add(prefix & $"invalid SifraOpstina: {item.SifraOpstina}")
        End If

        Require(errors, item.TransakciskaSmetka, prefix & "TransakciskaSmetka")

        If item.DenoviStazVkVrab < 0 Then
            errors.Add(prefix & "DenoviStazVkVrab cannot be negative.")
        End If

        If item.BrutoIznosVkVrab < 0D Then
            errors.Add(prefix & "BrutoIznosVkVrab cannot be negative.")
        End If

        If item.RabotniCasoviVkVrab < 0D Then
            errors.Add(prefix & "RabotniCasoviVkVrab cannot be negative.")
        End If

        ' As with the header, a Nothing detail list counts as empty. Each detail is then checked
        ' with the parent's row number, which goes into its message prefix.
        Dim details = If(item.MpinCalculationStDetail, New List(Of MpinCalculationStDetail)())
        If details.Count = 0 Then
            errors.Add(prefix & "at least one MpinCalculationStDetail is required.")
        End If

        For Each detail In details
            ValidateDetail(item.RedenBroj, detail, errors)
        Next
    End Sub

    Private Shared Sub ValidateDetail(parentRow As Integer, detail As MpinCalculationStDetail, errors As List(Of String))
        If detail Is Nothing Then
            errors.Add($"Employee row {parentRow}: empty detail row.")
            Return
        End If

        Dim prefix = $"Employee row {parentRow}, detail {detail.RedenBroj}: "

        ' Required codes are trimmed before lookup, so padding spaces are tolerated. Nothing
        ' becomes an empty string and is looked up like any other value.
        If Not SalaryCodeLists.VidStazCodes.Contains(TrimValue(detail.SifraRabotenOdnos)) Then
            errors.Add(prefix & $"invalid SifraRabotenOdnos: {detail.SifraRabotenOdnos}")
        End If

        If Not SalaryCodeLists.RabotniCasoviCodes.Contains(TrimValue(detail.SifraTipRabotenCas)) Then
            errors.Add(prefix & $"invalid SifraTipRabotenCas: {detail.SifraTipRabotenCas}")
        End If

        ' Optional codes are checked only when present, mirroring the minOccurs="0" fields in the
        ' schema; a blank value means absent and is accepted.
        If Not String.IsNullOrWhiteSpace(detail.SifraDvizenje) AndAlso Not SalaryCodeLists.SifriDvizenjeCodes.Contains(TrimValue(detail.SifraDvizenje)) Then
            errors.Add(prefix & $"invalid SifraDvizenje: {detail.SifraDvizenje}")
        End If

        If Not String.IsNullOrWhiteSpace(detail.SifraPodracnoZdravstvo) AndAlso Not SalaryCodeLists.PlaviKartoniCodes.Contains(TrimValue(detail.SifraPodracnoZdravstvo)) Then
            errors.Add(prefix & $"invalid SifraPodracnoZdravstvo: {detail.SifraPodracnoZdravstvo}")
        End If

        If Not String.IsNullOrWhiteSpace(detail.SifraOsloboduvanje) AndAlso Not SalaryCodeLists.OsloboduvanjaCodes.Contains(TrimValue(detail.SifraOsloboduvanje)) Then
            errors.Add(prefix & $"invalid SifraOsloboduvanje: {detail.SifraOsloboduvanje}")
        End If

        If Not String.IsNullOrWhiteSpace(detail.NadlezenOrganEdb) AndAlso Not SalaryCodeLists.NadlezenOrganCodes.Contains(TrimValue(detail.NadlezenOrganEdb)) Then
            errors.Add(prefix & $"invalid NadlezenOrganEdb: {detail.NadlezenOrganEdb}")
        End If

        ' Zero days, hours or amount pass; only negatives are reported.
        If detail.DenoviStaz < 0 Then
            errors.Add(prefix & "DenoviStaz cannot be negative.")
        End If

        If detail.BrojCasovi < 0 Then
            errors.Add(prefix & "BrojCasovi cannot be negative.")
        End If

        If detail.BrutoIznos < 0D Then
            errors.Add(prefix & "BrutoIznos cannot be negative.")
        End If
    End Sub

    Private Shared Sub ValidateTotals(mpin As MpinCalculation, items As List(Of MpinCalculationSt), errors As List(Of String))
        ' Only seven of the header totals are compared, each after rounding both sides to two
        ' decimals. For example, a header of 100.004 against rows of 60.002 + 40.003 = 100.005
        ' rounds to 100.00 versus 100.01 and is reported. A header of 100.004 against rows summing
        ' to 100.0049 rounds to 100.00 on both sides and passes. An empty list sums to 0, so a
        ' zero header total passes.
        If Round2(mpin.BrutoIznosVk) <> Round2(items.Sum(Function(item) item.BrutoIznosVkVrab)) Then
            errors.Add("BrutoIznosVk does not match employee total.")
        End If

        If Round2(mpin.ZadPIOIznosVk) <> Round2(items.Sum(Function(item) item.ZadPIOIznosVkVrab)) Then
            errors.Add("ZadPIOIznosVk does not match employee total.")
        End If

        If Round2(mpin.DopPIOIznosVk) <> Round2(items.Sum(Function(item) item.DopPIOIznosVkVrab)) Then
            errors.Add("DopPIOIznosVk does not match employee total.")
        End If

        If Round2(mpin.ZadFZOIznosVk) <> Round2(items.Sum(Function(item) item.ZadFZOIznosVkVrab)) Then
            errors.Add("ZadFZOIznosVk does not match employee total.")
        End If

        If Round2(mpin.DopFZOIznosVk) <> Round2(items.Sum(Function(item) item.DopFZOIznosVkVrab)) Then
            errors.Add("DopFZOIznosVk does not match employee total.")
        End If

        If Round2(mpin.PersonalenDanokIznosVk) <> Round2(items.Sum(Function(item) item.PersonalenDanokIznosVkVrab)) Then
            errors.Add("PersonalenDanokIznosVk does not match employee total.")
        End If

        If Round2(mpin.NetoIznosVk) <> Round2(items.Sum(Function(item) item.NetoIznosVkVrab)) Then
            errors.Add("NetoIznosVk does not match employee total.")
        End If
    End Sub

    Private Shared Function Round2(value As Decimal) As Decimal
        ' AwayFromZero rounds a midpoint outward: 2.345 becomes 2.35 and -2.345 becomes -2.35,
        ' whereas Decimal.Round's default would give 2.34.
        Return Decimal.Round(value, 2, MidpointRounding.AwayFromZero)
    End Function

    Private Shared Function TrimValue(value As String) As String
        ' Maps Nothing to an empty string so Trim cannot fail on a missing code.
        Return If(value, "").Trim()
    End Function

    Private Shared Sub Require(errors As List(Of String), value As String, fieldName As String)
        If String.IsNullOrWhiteSpace(value) Then
            errors.Add($"{fieldName} is required.")
        End If
    End Sub
End Class
