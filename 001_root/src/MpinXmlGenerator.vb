' Turns an MpinCalculation, with its nested MpinCalculationSt entries and their
' MpinCalculationStDetail rows, into XML text labelled UTF-8, in two shapes. GenerateXml checks
' the data with MpinGovernmentValidator under the FileSubmission profile and lets XmlSerializer
' lay out the whole object. SaveXmlToFile writes that same text to disk. GenerateWebServiceXml
' checks the data under the WebService profile and writes each element by hand through
' WriteCalculationBody, adding a KorisnickoIme element first. Both paths validate before writing
' anything and rethrow failures as a plain Exception whose message carries the original text.
' CreateTestMpinData builds a two-employee sample whose totals add up.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization

Public Class MpinXmlGenerator

    ''' <summary>
    ''' Generira XML string od MpinCalculation objekt
    ''' </summary>
    Public Function GenerateXml(mpinData As MpinCalculation) As String
        ' Any failure, including a rejection by EnsureValid, is caught below and rethrown as
        ' System.Exception with the original message appended, so callers cannot catch the
        ' original exception type.
        Try
            Dim validator = New MpinGovernmentValidator()
            ' Validation runs first, so invalid data throws before any serializer or writer is
            ' created.
            validator.EnsureValid(mpinData, MpinXmlProfile.FileSubmission)

            ' Kreiraj XmlSerializer za MpinCalculation
            Dim serializer = New XmlSerializer(GetType(MpinCalculation))

            ' Postavi XML options
            Dim settings = New XmlWriterSettings With {
                .Indent = True,
                .Encoding = Encoding.UTF8
            }

            ' Serializiraj objekt vo string
            Using stringWriter = New Utf8StringWriter()
                ' An XmlWriter created over a TextWriter takes its declared encoding from the
                ' TextWriter's Encoding property, not from settings.Encoding. Utf8StringWriter
                ' reports UTF-8, so the declaration reads utf-8 instead of the utf-16 a plain
                ' StringWriter would give.
                Using xmlWriter = System.Xml.XmlWriter.Create(stringWriter, settings)
                    ' Dodaj XML namespace deklaracije (prazno za no namespace)
                    Dim namespaces = New XmlSerializerNamespaces()
                    ' Mapping an empty prefix to an empty namespace stops XmlSerializer from
                    ' adding its default xsi and xsd namespace declarations to the root element.
                    namespaces.Add("", "")

                    serializer.Serialize(xmlWriter, mpinData, namespaces)
                End Using
                ' The text is read only after the inner Using has disposed the XmlWriter, which
                ' flushes its buffered output; reading it inside that block could return truncated
                ' XML.
                Return stringWriter.ToString()
            End Using

        Catch ex As Exception
            Throw New Exception("Грешка при генерирање на XML: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Builds the web-service payload element by element. Element order and the omission of blank
    ''' optional fields are therefore fixed by WriteCalculationBody rather than by serializer
    ''' attributes. The root is MpinCalculation, with KorisnickoIme as its first child.
    ''' </summary>
    Public Function GenerateWebServiceXml(mpinData As MpinCalculation, korisnickoIme As String) As String
        Try
            ' The user name is checked before the data, so a blank name fails even when the
            ' calculation itself is invalid. The InvalidOperationException is caught by this same
            ' Try and rewrapped like every other failure.
            If String.IsNullOrWhiteSpace(korisnickoIme) Then
                Throw New InvalidOperationException("KorisnickoIme is required for MPIN web-service XML.")
            End If

            Dim validator = New MpinGovernmentValidator()
            validator.EnsureValid(mpinData, MpinXmlProfile.WebService)

            Dim settings = New XmlWriterSettings With {
                .Indent = True,
                .Encoding = Encoding.UTF8,
                .OmitXmlDeclaration = False
            }

            Using stringWriter = New Utf8StringWriter()
                Using xmlWriter = System.Xml.XmlWriter.Create(stringWriter, settings)
                    ' WriteStartDocument emits the XML declaration, which OmitXmlDeclaration =
                    ' False permits, and WriteEndDocument closes any element still left open.
                    xmlWriter.WriteStartDocument()
                    xmlWriter.WriteStartElement("MpinCalculation")
                    xmlWriter.WriteElementString("KorisnickoIme", korisnickoIme)
                    WriteCalculationBody(xmlWriter, mpinData)
                    xmlWriter.WriteEndElement()
                    xmlWriter.WriteEndDocument()
                End Using

                ' As in GenerateXml, the text is read only after the XmlWriter has been disposed
                ' and flushed.
                Return stringWriter.ToString()
            End Using

        Catch ex As Exception
            Throw New Exception("Грешка при генерирање на MPIN web-service XML: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Writes the header fields, then one MpinCalculationSt element per employee with its
    ''' MpinCalculationStDetail children nested inside, in the fixed order below; the caller opens
    ''' and closes the root. Values passed straight to WriteElementString are written even when
    ''' empty, while those passed through WriteOptionalElement vanish when blank. MpinCalculationSt
    ''' and each MpinCalculationStDetail collection must be non-Nothing, because a For Each over
    ''' Nothing throws.
    ''' </summary>
    Private Shared Sub WriteCalculationBody(writer As XmlWriter, mpinData As MpinCalculation)
        writer.WriteElementString("EdbIsplatitel", mpinData.EdbIsplatitel)
        writer.WriteElementString("SifraVidObvrznik", mpinData.SifraVidObvrznik)
        WriteOptionalElement(writer, "VoImeNaObvrznikEdb", mpinData.VoImeNaObvrznikEdb)
        writer.WriteElementString("SifraVidObvrska", mpinData.SifraVidObvrska)
        writer.WriteElementString("MesecPridonesi", mpinData.MesecPridonesi)
        writer.WriteElementString("GodinaPridonesi", mpinData.GodinaPridonesi.ToString())
        writer.WriteElementString("BrojVraboteni", mpinData.BrojVraboteni.ToString())
        writer.WriteElementString("BrutoIznosVk", FormatDecimal(mpinData.BrutoIznosVk))
        writer.WriteElementString("ZadPIOIznosVk", FormatDecimal(mpinData.ZadPIOIznosVk))
        writer.WriteElementString("DopPIOIznosVk", FormatDecimal(mpinData.DopPIOIznosVk))
        writer.WriteElementString("ZadFZOIznosVk", FormatDecimal(mpinData.ZadFZOIznosVk))
        writer.WriteElementString("DopFZOIznosVk", FormatDecimal(mpinData.DopFZOIznosVk))
        writer.WriteElementString("ZadPovredaRabIznosVk", FormatDecimal(mpinData.ZadPovredaRabIznosVk))
        writer.WriteElementString("DopPovredaRabIznosVk", FormatDecimal(mpinData.DopPovredaRabIznosVk))
        writer.WriteElementString("ZadVrabotuvanjeIznosVk", FormatDecimal(mpinData.ZadVrabotuvanjeIznosVk))
        writer.WriteElementString("DopVrabotuvanjeIznosVk", FormatDecimal(mpinData.DopVrabotuvanjeIznosVk))
        writer.WriteElementString("ZadBenefStazIznosVk", FormatDecimal(mpinData.ZadBenefStazIznosVk))
        writer.WriteElementString("DopBenefStazIznosVk", FormatDecimal(mpinData.DopBenefStazIznosVk))
        writer.WriteElementString("PersonalenDanokIznosVk", FormatDecimal(mpinData.PersonalenDanokIznosVk))
        writer.WriteElementString("NetoIznosVk", FormatDecimal(mpinData.NetoIznosVk))
        writer.WriteElementString("EfektivnoNetoIznosVk", FormatDecimal(mpinData.EfektivnoNetoIznosVk))
        writer.WriteElementString("DanocnoOslobIznosVk", FormatDecimal(mpinData.DanocnoOslobIznosVk))
        WriteOptionalElement(writer, "Zabeleska", mpinData.Zabeleska)

        ' Employees and detail rows are written in list order, and RedenBroj is copied as stored
        ' rather than renumbered here.
        For Each mpinSt In mpinData.MpinCalculationSt
            writer.WriteStartElement("MpinCalculationSt")
            writer.WriteElementString("RedenBroj", mpinSt.RedenBroj.ToString())
            writer.WriteElementString("VrabotenEmbg", mpinSt.VrabotenEmbg)
            writer.WriteElementString("SifraOpstina", mpinSt.SifraOpstina)
            writer.WriteElementString("TransakciskaSmetka", mpinSt.TransakciskaSmetka)
            writer.WriteElementString("DenoviStazVkVrab", mpinSt.DenoviStazVkVrab.ToString())
            writer.WriteElementString("BrutoIznosVkVrab", FormatDecimal(mpinSt.BrutoIznosVkVrab))
            writer.WriteElementString("ZadPIOIznosVkVrab", FormatDecimal(mpinSt.ZadPIOIznosVkVrab))
            writer.WriteElementString("DopPIOIznosVkVrab", FormatDecimal(mpinSt.DopPIOIznosVkVrab))
            writer.WriteElementString("ZadFZOIznosVkVrab", FormatDecimal(mpinSt.ZadFZOIznosVkVrab))
            writer.WriteElementString("DopFZOIznosVkVrab", FormatDecimal(mpinSt.DopFZOIznosVkVrab))
            writer.WriteElementString("ZadPovredaRabIznosVkVrab", FormatDecimal(mpinSt.ZadPovredaRabIznosVkVrab))
            writer.WriteElementString("DopPovredaRabIznosVkVrab", FormatDecimal(mpinSt.DopPovredaRabIznosVkVrab))
            writer.WriteElementString("ZadVrabotuvanjeIznosVkVrab", FormatDecimal(mpinSt.ZadVrabotuvanjeIznosVkVrab))
            writer.WriteElementString("DopVrabotuvanjeIznosVkVrab", FormatDecimal(mpinSt.DopVrabotuvanjeIznosVkVrab))
            writer.WriteElementString("ZadBenefStazIznosVkVrab", FormatDecimal(mpinSt.ZadBenefStazIznosVkVrab))
            writer.WriteElementString("DopBenefStazIznosVkVrab", FormatDecimal(mpinSt.DopBenefStazIznosVkVrab))
            writer.WriteElementString("PersonalenDanokIznosVkVrab", FormatDecimal(mpinSt.PersonalenDanokIznosVkVrab))
            writer.WriteElementString("NetoIznosVkVrab", FormatDecimal(mpinSt.NetoIznosVkVrab))
            writer.WriteElementString("EfektivnoNetoIznosVkVrab", FormatDecimal(mpinSt.EfektivnoNetoIznosVkVrab))
            writer.WriteElementString("DanocnoOslobIznosVkVrab", FormatDecimal(mpinSt.DanocnoOslobIznosVkVrab))
            writer.WriteElementString("RabotniCasoviVkVrab", FormatDecimal(mpinSt.RabotniCasoviVkVrab))

            For Each detail In mpinSt.MpinCalculationStDetail
                writer.WriteStartElement("MpinCalculationStDetail")
                writer.WriteElementString("RedenBroj", detail.RedenBroj.ToString())
                writer.WriteElementString("SifraRabotenOdnos", detail.SifraRabotenOdnos)
                WriteOptionalElement(writer, "BrojDogovor", detail.BrojDogovor)
                WriteOptionalElement(writer, "DatumPocetok", detail.DatumPocetok)
                WriteOptionalElement(writer, "DatumZavrsuvanje", detail.DatumZavrsuvanje)
                writer.WriteElementString("DenoviStaz", detail.DenoviStaz.ToString())
                writer.WriteElementString("SifraTipRabotenCas", detail.SifraTipRabotenCas)
                WriteOptionalElement(writer, "SifraDvizenje", detail.SifraDvizenje)
                WriteOptionalElement(writer, "SifraPodracnoZdravstvo", detail.SifraPodracnoZdravstvo)
                WriteOptionalElement(writer, "SifraOsloboduvanje", detail.SifraOsloboduvanje)
                WriteOptionalElement(writer, "NadlezenOrganEdb", detail.NadlezenOrganEdb)
                writer.WriteElementString("BrojCasovi", detail.BrojCasovi.ToString())
                writer.WriteElementString("BrutoIznos", FormatDecimal(detail.BrutoIznos))
                ' Each WriteStartElement is paired with a WriteEndElement; dropping one would nest
                ' the following sibling inside the unclosed element.
                writer.WriteEndElement()
            Next

            writer.WriteEndElement()
        Next
    End Sub

    ''' <summary>
    ''' Whitespace-only values count as blank, so Nothing, "" and "  " all omit the element entirely
    ''' rather than writing an empty one.
    ''' </summary>
    Private Shared Sub WriteOptionalElement(writer As XmlWriter, name As String, value As String)
        If Not String.IsNullOrWhiteSpace(value) Then
            writer.WriteElementString(name, value)
        End If
    End Sub

    ''' <summary>
    ''' The invariant culture fixes the decimal separator as a dot, so 1234.5D becomes "1234.5" even
    ''' where the machine culture would print "1234,5". Decimal keeps its scale, so 0.00D is written
    ''' as "0.00" and 150000D as "150000".
    ''' </summary>
    Private Shared Function FormatDecimal(value As Decimal) As String
        Return value.ToString(Global.System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Funkcija za kreiranje testovi podatoci
    ''' </summary>
    Public Function CreateTestMpinData() As MpinCalculation
        ' The sample is internally consistent. The two employees' gross amounts, 80000 + 70000,
        ' give BrutoIznosVk 150000. Likewise 5600 + 4900 give ZadPIOIznosVk 10500, 12000 + 10500
        ' give PersonalenDanokIznosVk 22500, and 64000 + 56000 give NetoIznosVk 120000.
        ' BrojVraboteni 2 matches the two entries added below.
        Dim mpinData = New MpinCalculation With {
            .EdbIsplatitel = "123456789",
            .SifraVidObvrznik = "110",
            .SifraVidObvrska = "101",
            .MesecPridonesi = "01",
            .GodinaPridonesi = 2024,
            .BrojVraboteni = 2,
            .BrutoIznosVk = 150000D,
            .ZadPIOIznosVk = 10500D,
            .DopPIOIznosVk = 0.00D,
            .ZadFZOIznosVk = 7500D,
            .DopFZOIznosVk = 0.00D,
            .ZadPovredaRabIznosVk = 150D,
            .DopPovredaRabIznosVk = 0.00D,
            .ZadVrabotuvanjeIznosVk = 750D,
            .DopVrabotuvanjeIznosVk = 0.00D,
            .ZadBenefStazIznosVk = 0.00D,
            .DopBenefStazIznosVk = 0.00D,
            .PersonalenDanokIznosVk = 22500D,
            .NetoIznosVk = 120000D,
            .EfektivnoNetoIznosVk = 120000D,
            .DanocnoOslobIznosVk = 0.00D,
            .Zabeleska = "Тест податоци",
            .MpinCalculationSt = New List(Of MpinCalculationSt)()
        }

        ' Prv vraboten
        Dim mpinSt1 = New MpinCalculationSt With {
            .RedenBroj = 1,
            .VrabotenEmbg = "0101000000001",
            .SifraOpstina = "103",
            .TransakciskaSmetka = "1234567890123456",
            .DenoviStazVkVrab = 22,
            .BrutoIznosVkVrab = 80000D,
            .ZadPIOIznosVkVrab = 5600D,
            .DopPIOIznosVkVrab = 0.00D,
            .ZadFZOIznosVkVrab = 4000D,
            .DopFZOIznosVkVrab = 0.00D,
            .ZadPovredaRabIznosVkVrab = 80D,
            .DopPovredaRabIznosVkVrab = 0.00D,
            .ZadVrabotuvanjeIznosVkVrab = 400D,
            .DopVrabotuvanjeIznosVkVrab = 0.00D,
            .ZadBenefStazIznosVkVrab = 0.00D,
            .DopBenefStazIznosVkVrab = 0.00D,
            .PersonalenDanokIznosVkVrab = 12000D,
            .NetoIznosVkVrab = 64000D,
            .EfektivnoNetoIznosVkVrab = 64000D,
            .DanocnoOslobIznosVkVrab = 0.00D,
            .RabotniCasoviVkVrab = 176,
            .MpinCalculationStDetail = New List(Of MpinCalculationStDetail)()
        }

        ' Detalji za prv vraboten
        Dim detail1 = New MpinCalculationStDetail With {
            .RedenBroj = 1,
            .SifraRabotenOdnos = "0050",
            .BrojDogovor = "ДГВ-001",
            .DenoviStaz = 22,
            .SifraTipRabotenCas = "001",
            .BrojCasovi = 176,
            .BrutoIznos = 80000D
        }
        ' The detail lists are created in the initializers above, so Add has a list to append to.
        ' Each employee gets one detail row whose BrutoIznos, DenoviStaz and BrojCasovi equal that
        ' employee's totals, for example 80000, 22 and 176 here.
        mpinSt1.MpinCalculationStDetail.Add(detail1)

        mpinData.MpinCalculationSt.Add(mpinSt1)

        ' Vtor vraboten
        Dim mpinSt2 = New MpinCalculationSt With {
            .RedenBroj = 2,
            .VrabotenEmbg = "0101000000002",
            .SifraOpstina = "152",
            .TransakciskaSmetka = "2345678901234567",
            .DenoviStazVkVrab = 20,
            .BrutoIznosVkVrab = 70000D,
            .ZadPIOIznosVkVrab = 4900D,
            .DopPIOIznosVkVrab = 0.00D,
            .ZadFZOIznosVkVrab = 3500D,
            .DopFZOIznosVkVrab = 0.00D,
            .ZadPovredaRabIznosVkVrab = 70D,
            .DopPovredaRabIznosVkVrab = 0.00D,
            .ZadVrabotuvanjeIznosVkVrab = 350D,
            .DopVrabotuvanjeIznosVkVrab = 0.00D,
            .ZadBenefStazIznosVkVrab = 0.00D,
            .DopBenefStazIznosVkVrab = 0.00D,
            .PersonalenDanokIznosVkVrab = 10500D,
            .NetoIznosVkVrab = 56000D,
            .EfektivnoNetoIznosVkVrab = 56000D,
            .DanocnoOslobIznosVkVrab = 0.00D,
            .RabotniCasoviVkVrab = 160,
            .MpinCalculationStDetail = New List(Of MpinCalculationStDetail)()
        }

        ' Detalji za vtor vraboten
        Dim detail2 = New MpinCalculationStDetail With {
            .RedenBroj = 1,
            .SifraRabotenOdnos = "0050",
            .BrojDogovor = "ДГВ-002",
            .DenoviStaz = 20,
            .SifraTipRabotenCas = "001",
            .BrojCasovi = 160,
            .BrutoIznos = 70000D
        }
        mpinSt2.MpinCalculationStDetail.Add(detail2)

        mpinData.MpinCalculationSt.Add(mpinSt2)

        Return mpinData
    End Function

    ''' <summary>
    ''' Funkcija za zapishuvanje XML vo datoteka
    ''' </summary>
    Public Sub SaveXmlToFile(mpinData As MpinCalculation, filePath As String)
        ' Uses the file-submission form from GenerateXml. A failure there arrives already wrapped,
        ' so its message carries both prefixes.
        Try
            Dim xmlContent = GenerateXml(mpinData)
            ' File.WriteAllText replaces any existing file, and with Encoding.UTF8 it writes a
            ' byte-order mark ahead of the text, matching the utf-8 declaration.
            File.WriteAllText(filePath, xmlContent, Encoding.UTF8)
            Console.WriteLine("XML датотеката е зачувана: " & filePath)
        Catch ex As Exception
            Throw New Exception("Грешка при зачувување на XML датотеката: " & ex.Message)
        End Try
    End Sub

End Class

''' <summary>
''' Reports UTF-8 as its encoding while still holding the text as an in-memory .NET string; only the
''' encoding named in XmlWriter's declaration changes, not what ToString returns.
''' </summary>
Friend Class Utf8StringWriter
    Inherits StringWriter

    Public Overrides ReadOnly Property Encoding As Encoding
        Get
            Return Global.System.Text.Encoding.UTF8
        End Get
    End Property
End Class
