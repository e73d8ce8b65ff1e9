' Builds a monthly XML file of salary contributions for one company and its employees, and checks
' such a file against an XSD schema. BuildMpinXml turns each employee into an MpinEmployeeXmlRow.
' Where sums from GetEmployeeDetails are positive, it replaces the row's gross and hours with
' them, and it always replaces the row's days. It passes each row to ApplyCalculatedMpinAmounts,
' then writes company totals followed by one element per employee through WriteEmployeeMpin. Every
' amount goes through Money and XmlValue, so it is rounded to two decimals and written with the
' invariant culture. The remaining handlers drag, minimize or close the window, and two buttons
' only show an information box.
Imports System.Globalization
Imports System.IO
Imports System.Linq
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Newtonsoft.Json
Imports System.Text.Json
Imports System.Xml
Imports System.Xml.Schema

Partial Public Class SalaryWindow
    Inherits Window

    ''' <summary>
    ''' Returns the path of the written file; XmlWriter.Create replaces any file already at that
    ''' path. The folder is created and the schema copied before the tax-number check, so a missing
    ''' number throws after those steps but before any XML is written.
    ''' </summary>
    Private Function BuildMpinXml(company As SalaryCompanyRow,
                                  employees As List(Of Emploeyee_Result),
                                  year As Integer,
                                  month As Integer) As String
        ' The month is zero-padded, so month 3 is stored in a folder named 03 under the year
        ' folder.
        Dim folder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "sallary", year.ToString(CultureInfo.InvariantCulture), month.ToString("00", CultureInfo.InvariantCulture))
        Directory.CreateDirectory(folder)

        ' The copy sits beside the XML as schema.xsd because the root element points to that
        ' relative name; if the source schema is missing, the copy is skipped and the reference
        ' remains.
        Dim xsdSource = MpinResourcePath("mpin.xsd")
        Dim xsdTarget = Path.Combine(folder, "schema.xsd")
        If File.Exists(xsdSource) Then
            File.Copy(xsdSource, xsdTarget, True)
        End If

        ' With month 7 the name ends in _07_101.xml after the sanitized short name and the year.
        Dim filePath = Path.Combine(folder, $"{SafeFileName(company.Short_Name)}_{year}_{month:00}_101.xml")
        ' Tax_Number wins whenever it is not Nothing, even if it holds no digits, and PID is only
        ' a fallback. Only digits are kept, and the same value fills both EDB header elements.
        Dim edb = DigitsOnly(If(company.Parent_Company?.Tax_Number, company.Parent_Company?.PID))
        If String.IsNullOrWhiteSpace(edb) Then
            Throw New InvalidOperationException("Недостасува ЕДБ/даночен број за фирмата.")
        End If

        ' RedenBroj follows the order of the incoming list, starting at 1. Money turns missing or
        ' unparsable values into 0, and it also rounds Working_Hours to two places.
        Dim rows = employees _
            .Select(Function(employee, index) New MpinEmployeeXmlRow With {
                .Employee = employee,
                .RedenBroj = index + 1,
                .Gross = Money(employee.Gross_Sallary),
                .ZadPio = Money(employee.Zadolzitelno_PIO),
                .DopPio = Money(employee.Dopolnitelno_PIO),
                .ZadFzo = Money(employee.Zadolzitelno_FZO),
                .DopFzo = Money(employee.Dopolnitelno_FZO),
                .ZadPovreda = Money(employee.Zadolzitelno_Povreda),
                .DopPovreda = Money(employee.Dopolnitelno_Povreda),
                .ZadVrabotuvanje = Money(employee.Zadolzitelno_Vrabotuvanje),
                .DopVrabotuvanje = Money(employee.Dopolnitelno_Vrabotuvanje),
                .ZadBeneficiran = Money(employee.Zadolzitelno_Beneficiran),
                .DopBeneficiran = Money(employee.Dopolnitelno_Beneficiran),
                .PersonalenDanok = Money(employee.Personalen_Danok),
                .Neto = Money(employee.Neto_Iznos),
                .EfektivnoNeto = Money(employee.Efektivno_Neto_Iznos),
                .DanocnoOslob = Money(employee.Danocno_Oslob),
                .RabotniCasovi = Money(employee.Working_Hours)
            }) _
            .ToList()

        ' Detail sums override the employee-level gross and hours only when positive, so an
        ' employee with no details keeps the summary figures. DenoviStaz is always replaced, even
        ' by 0.
        For Each row In rows
            row.Details = GetEmployeeDetails(company, row.Employee).ToList()
            Dim calculatedGross = Aggregate detail In row.Details Into Sum(Money(detail.Calculated_Gross))
            Dim workingHours = Aggregate detail In row.Details Into Sum(Money(detail.Hours))
            ' The largest Total_Hours is used, not the sum: details with 80 and 168 give 168.
            Dim totalHours = If(row.Details.Count > 0, row.Details.Max(Function(detail) Money(detail.Total_Hours)), 0D)
            Dim stazDenovi = Aggregate detail In row.Details Into Sum(DetailDays(detail))

            If calculatedGross > 0 Then
                row.Gross = calculatedGross
            End If
            If workingHours > 0 Then
                row.RabotniCasovi = workingHours
            End If
            If totalHours > 0 Then
                row.TotalHours = totalHours
            End If
            row.DenoviStaz = stazDenovi

            ' Runs after the detail overrides, so it sees the detail-derived gross, hours and
            ' days.
            ApplyCalculatedMpinAmounts(row, year, month)
        Next

        ' UTF8Encoding(False) writes the file without a byte-order mark.
        Dim settings As New XmlWriterSettings() With {
            .Encoding = New UTF8Encoding(False),
            .Indent = True,
            .NewLineChars = Environment.NewLine
        }

        Using writer = XmlWriter.Create(filePath, settings)
            writer.WriteStartDocument()
            writer.WriteStartElement("MpinCalculation")
            ' Binds the xsi prefix to the XML Schema instance namespace on the root element.
            writer.WriteAttributeString("xsi", "noNamespaceSchemaLocation", "http://www.w3.org/2001/XMLSchema-instance", "schema.xsd")

            WriteElement(writer, "EdbIsplatitel", edb)
            WriteElement(writer, "SifraVidObvrznik", company.SifraVidObvrznik.Trim())
            WriteElement(writer, "VoImeNaObvrznikEdb", edb)
            WriteElement(writer, "SifraVidObvrska", company.SifraVidObvrska.Trim())
            WriteElement(writer, "MesecPridonesi", month.ToString("00", CultureInfo.InvariantCulture))
            WriteElement(writer, "GodinaPridonesi", year)
            WriteElement(writer, "BrojVraboteni", rows.Count)
            ' Header totals are sums of the already rounded and adjusted row values, so they equal
            ' the sum of the per-employee elements exactly.
            WriteElement(writer, "BrutoIznosVk", rows.Sum(Function(x) x.Gross))
            WriteElement(writer, "ZadPIOIznosVk", rows.Sum(Function(x) x.ZadPio))
            WriteElement(writer, "DopPIOIznosVk", rows.Sum(Function(x) x.DopPio))
            WriteElement(writer, "ZadFZOIznosVk", rows.Sum(Function(x) x.ZadFzo))
            WriteElement(writer, "DopFZOIznosVk", rows.Sum(Function(x) x.DopFzo))
            WriteElement(writer, "ZadPovredaRabIznosVk", rows.Sum(Function(x) x.ZadPovreda))
            WriteElement(writer, "DopPovredaRabIznosVk", rows.Sum(Function(x) x.DopPovreda))
            WriteElement(writer, "ZadVrabotuvanjeIznosVk", rows.Sum(Function(x) x.ZadVrabotuvanje))
            WriteElement(writer, "DopVrabotuvanjeIznosVk", rows.Sum(Function(x) x.DopVrabotuvanje))
            WriteElement(writer, "ZadBenefStazIznosVk", rows.Sum(Function(x) x.ZadBeneficiran))
            WriteElement(writer, "DopBenefStazIznosVk", rows.Sum(Function(x) x.DopBeneficiran))
            WriteElement(writer, "PersonalenDanokIznosVk", rows.Sum(Function(x) x.PersonalenDanok))
            WriteElement(writer, "NetoIznosVk", rows.Sum(Function(x) x.Neto))
            WriteElement(writer, "EfektivnoNetoIznosVk", rows.Sum(Function(x) x.EfektivnoNeto))
            WriteElement(writer, "DanocnoOslobIznosVk", rows.Sum(Function(x) x.DanocnoOslob))
            ' Written as an empty element with separate start and end tags, because WriteElement
            ' always writes a full end tag.
            WriteElement(writer, "Zabeleska", "")

            For Each row In rows
                WriteEmployeeMpin(writer, row, year, month)
            Next

            writer.WriteEndElement()
            writer.WriteEndDocument()
        End Using

        Return filePath
    End Function

    Private Sub WriteEmployeeMpin(writer As XmlWriter, row As MpinEmployeeXmlRow, year As Integer, month As Integer)
        Dim daysInMonth = Date.DaysInMonth(year, month)
        Dim employee = row.Employee

        writer.WriteStartElement("MpinCalculationSt")
        ' The values written here are the ones BuildMpinXml may have replaced from details, not
        ' the raw employee fields.
        WriteElement(writer, "RedenBroj", row.RedenBroj)
        WriteElement(writer, "VrabotenEmbg", DigitsOnly(employee.PID))
        ' Only the first three digits of the municipality code are kept.
        WriteElement(writer, "SifraOpstina", MunicipalityCode(employee.Municipality_Code))
        WriteElement(writer, "TransakciskaSmetka", DigitsOnly(employee.Bank_Account_Number))
        WriteElement(writer, "DenoviStazVkVrab", row.DenoviStaz)
        WriteElement(writer, "BrutoIznosVkVrab", row.Gross)
        WriteElement(writer, "ZadPIOIznosVkVrab", row.ZadPio)
        WriteElement(writer, "DopPIOIznosVkVrab", row.DopPio)
        WriteElement(writer, "ZadFZOIznosVkVrab", row.ZadFzo)
        WriteElement(writer, "DopFZOIznosVkVrab", row.DopFzo)
        WriteElement(writer, "ZadPovredaRabIznosVkVrab", row.ZadPovreda)
        WriteElement(writer, "DopPovredaRabIznosVkVrab", row.DopPovreda)
        WriteElement(writer, "ZadVrabotuvanjeIznosVkVrab", row.ZadVrabotuvanje)
        WriteElement(writer, "DopVrabotuvanjeIznosVkVrab", row.DopVrabotuvanje)
        WriteElement(writer, "ZadBenefStazIznosVkVrab", row.ZadBeneficiran)
        WriteElement(writer, "DopBenefStazIznosVkVrab", row.DopBeneficiran)
        WriteElement(writer, "PersonalenDanokIznosVkVrab", row.PersonalenDanok)
        WriteElement(writer, "NetoIznosVkVrab", row.Neto)
        WriteElement(writer, "EfektivnoNetoIznosVkVrab", row.EfektivnoNeto)
        WriteElement(writer, "DanocnoOslobIznosVkVrab", row.DanocnoOslob)
        WriteElement(writer, "RabotniCasoviVkVrab", row.RabotniCasovi)

        ' Detail numbering restarts at 1 for every employee.
        For index = 0 To row.Details.Count - 1
            Dim detail = row.Details(index)
            writer.WriteStartElement("MpinCalculationStDetail")
            WriteElement(writer, "RedenBroj", index + 1)
            ' Missing text fields become empty elements. Dates are written as their stored
            ' strings, trimmed but not reformatted.
            WriteElement(writer, "SifraRabotenOdnos", If(detail.Code, "").Trim())
            WriteElement(writer, "BrojDogovor", If(detail.Contract, "").Trim())
            WriteElement(writer, "DatumPocetok", If(detail.From_Date, "").Trim())
            WriteElement(writer, "DatumZavrsuvanje", If(detail.To_Date, "").Trim())
            ' Recomputed per detail with the same DetailDays used for the row total, so the detail
            ' days add up to DenoviStazVkVrab.
            WriteElement(writer, "DenoviStaz", DetailDays(detail))
            WriteElement(writer, "SifraTipRabotenCas", If(detail.Hour_Type, "").Trim())
            WriteElement(writer, "SifraDvizenje", If(detail.Moving, "").Trim())
            WriteElement(writer, "SifraPodracnoZdravstvo", If(detail.Area_Unit, "").Trim())
            WriteElement(writer, "SifraOsloboduvanje", If(detail.Freeling, "").Trim())
            WriteElement(writer, "NadlezenOrganEdb", If(detail.Supervisor_Unit, "").Trim())
            WriteElement(writer, "BrojCasovi", Money(detail.Hours))
            WriteElement(writer, "BrutoIznos", Money(detail.Calculated_Gross))
            writer.WriteEndElement()
        Next

        writer.WriteEndElement()
    End Sub

    ''' <summary>
    ''' WriteFullEndElement gives every element a separate start and end tag, never a self-closing
    ''' one, including when the value is Nothing.
    ''' </summary>
    Private Shared Sub WriteElement(writer As XmlWriter, name As String, value As Object)
        writer.WriteStartElement(name)
        If value IsNot Nothing Then
            writer.WriteString(XmlValue(value))
        End If
        writer.WriteFullEndElement()
    End Sub

    ''' <summary>
    ''' The 0.## format drops trailing zeros, so 1234.50 becomes 1234.5 and 100.00 becomes 100.
    ''' Integers and strings pass through Convert.ToString with the invariant culture.
    ''' </summary>
    Private Shared Function XmlValue(value As Object) As String
        If TypeOf value Is Decimal Then
            Return CDec(value).ToString("0.##", CultureInfo.InvariantCulture)
        End If
        If TypeOf value Is Double Then
            Return CDbl(value).ToString("0.##", CultureInfo.InvariantCulture)
        End If
        If TypeOf value Is Single Then
            Return CSng(value).ToString("0.##", CultureInfo.InvariantCulture)
        End If
        If TypeOf value Is Date Then
            Return CDate(value).ToString("d.MM.yyyy", CultureInfo.InvariantCulture)
        End If
        Return Convert.ToString(value, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Tries the invariant culture first and the current culture only if that fails. It rounds half
    ''' away from zero, so 2.345 gives 2.35. Nothing, DBNull, blank and unparsable input all give 0.
    ''' </summary>
    Private Shared Function Money(value As Object) As Decimal
        If value Is Nothing OrElse value Is DBNull.Value Then
            Return 0D
        End If
        Dim text = Convert.ToString(value, CultureInfo.InvariantCulture).Trim()
        If text = "" Then
            Return 0D
        End If
        Dim parsed As Decimal
        If Decimal.TryParse(text, NumberStyles.Any, CultureInfo.InvariantCulture, parsed) Then
            Return Math.Round(parsed, 2, MidpointRounding.AwayFromZero)
        End If
        If Decimal.TryParse(text, NumberStyles.Any, CultureInfo.CurrentCulture, parsed) Then
            Return Math.Round(parsed, 2, MidpointRounding.AwayFromZero)
        End If
        Return 0D
    End Function

    ''' <summary>
    ''' Char.IsDigit also accepts non-ASCII Unicode digits. For example, MK 12-34 becomes 1234, and
    ''' null or blank input gives an empty string.
    ''' </summary>
    Private Shared Function DigitsOnly(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then
            Return ""
        End If
        Return New String(value.Where(Function(ch) Char.IsDigit(ch)).ToArray())
    End Function

    ''' <summary>
    ''' 07-1 gives 071, while a code with fewer than three digits, such as 5, is returned unchanged.
    ''' </summary>
    Private Shared Function MunicipalityCode(value As String) As String
        Dim digits = DigitsOnly(value)
        If digits.Length >= 3 Then
            Return digits.Substring(0, 3)
        End If
        Return digits
    End Function

    ''' <summary>
    ''' Counts days inclusively, so a range from day 1 to day 30 of a month gives 30 and a single
    ''' day gives 1. It returns 0 when either date is missing or unparsable, or when the end is
    ''' before the start.
    ''' </summary>
    Private Shared Function DetailDays(detail As SalaryDetailRow) As Integer
        Dim fromDate As Date
        Dim toDate As Date
        If TryParseMpinDate(detail?.From_Date, fromDate) AndAlso
           TryParseMpinDate(detail?.To_Date, toDate) AndAlso
           toDate >= fromDate Then
            Return CInt((toDate.Date - fromDate.Date).TotalDays) + 1
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Accepts a one- or two-digit day and month with a four-digit year separated by dots. Any
    ''' other shape, including a time part, fails. DateTimeStyles.None rejects surrounding spaces,
    ''' so the value is trimmed first.
    ''' </summary>
    Private Shared Function TryParseMpinDate(value As String, ByRef result As Date) As Boolean
        If String.IsNullOrWhiteSpace(value) Then
            Return False
        End If
        Return Date.TryParseExact(value.Trim(),
                                  {"d.MM.yyyy", "dd.MM.yyyy", "d.M.yyyy", "dd.M.yyyy"},
                                  CultureInfo.InvariantCulture,
                                  DateTimeStyles.None,
                                  result)
    End Function

    ''' <summary>
    ''' Public entry so code outside this class parses dates with exactly the same accepted formats.
    ''' </summary>
    Public Shared Function TryParseMpinDateValue(value As String, ByRef result As Date) As Boolean
        Return TryParseMpinDate(value, result)
    End Function

    ''' <summary>
    ''' Returns an empty string when the file matches the schema; otherwise it returns every
    ''' validation message joined by new lines. A missing schema yields a single message instead of
    ''' validation.
    ''' </summary>
    Private Shared Function ValidateMpinXml(xmlPath As String) As String
        Dim xsdPath = MpinResourcePath("mpin.xsd")
        If Not File.Exists(xsdPath) Then
            Return $"Не е пронајдена XSD шемата: {xsdPath}"
        End If

        Dim errors As New List(Of String)()
        Dim settings As New XmlReaderSettings() With {
            .ValidationType = ValidationType.Schema
        }
        ' Passing Nothing takes the target namespace from the schema file itself.
        settings.Schemas.Add(Nothing, xsdPath)
        AddHandler settings.ValidationEventHandler, Sub(sender As Object, e As ValidationEventArgs)
                                                        errors.Add(e.Message)
                                                    End Sub

        ' Reading every node is what raises the validation events. A document that is not
        ' well-formed throws from Read instead of adding to the list.
        Using reader = XmlReader.Create(xmlPath, settings)
            Do
            Loop While reader.Read()
        End Using

        Return String.Join(Environment.NewLine, errors)
    End Function

    ''' <summary>
    ''' Shows an information box and changes nothing.
    ''' </summary>
    Private Sub NewEmployeeButton_Click(sender As Object, e As RoutedEventArgs)
        MessageBox.Show("Регистрацијата на нов вработен ќе ја поврземе со постоечката HR контрола во следниот чекор.", "Плата", MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

    Private Sub DeleteEmployeeButton_Click(sender As Object, e As RoutedEventArgs)
        MessageBox.Show("Бришењето ќе го поврземе со истата логика како старата форма, по избор на финалниот тек.", "Плата", MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

    ''' <summary>
    ''' A double-click skips DragMove, which is valid here because the left button is still down.
    ''' </summary>
    Private Sub TitleBar_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        If e.ClickCount <> 2 Then
            DragMove()
        End If
    End Sub

    Private Sub MinimizeButton_Click(sender As Object, e As RoutedEventArgs)
        WindowState = WindowState.Minimized
    End Sub

    Private Sub CloseButton_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub

End Class
