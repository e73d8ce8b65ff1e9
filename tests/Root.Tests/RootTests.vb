Imports System.IO
Imports System.Xml.Linq

''' <summary>
''' Every test runs the calculator with the same settings; for a gross of 50000 the rates 18.8, 7.5,
''' 0.5 and 1.2 percent give 9400, 3750, 250 and 600, 14000 in all.
''' </summary>
Public Class SalaryCalculatorTests

    ''' <summary>
    ''' The 2024 rates: average salary 60000 (minimum base 30000), 18.8 / 7.5 / 0.5 / 1.2 % and 10 %
    ''' tax after an exemption of 10932.
    ''' </summary>
    Private Shared Function Settings() As SalarySettings
        ' RabSati 176 is the full month: 22 days of 8 hours, the hours an employee's own hours are
        ' measured against when the minimum base is scaled.
        Return New SalarySettings With {
            .Year = 2024,
            .ProsecnaMesecnaPlata = 60000D,
            .LicnoOsloboduvawe = 10932D,
            .StapkaZaZPIO = 18.8D,
            .StapkaZaZZO = 7.5D,
            .StapkaZaZZODopolnitelno = 0.5D,
            .StapkaZaZOVoSlucajNaNevrabotenost = 1.2D,
            .StapkaNaPDDP = 10D,
            .RabSati = 176
        }
    End Function

    Private Shared Function Calculate(employee As SalaryEmployeeInput) As SalaryEmployeeResult
        ' A new calculator per call, so nothing carries over between tests.
        Return New SalaryCalculator().CalculateEmployee(employee, Settings())
    End Function

    <Fact>
    Public Sub GrossSalaryGivesContributionsTaxAndNet()
        Dim result = Calculate(New SalaryEmployeeInput With {.Gross_Sallary = 50000D})

        Assert.Equal(9400D, result.ZadPIO)
        Assert.Equal(3750D, result.ZadFZO)
        Assert.Equal(250D, result.ZadPovredaRab)
        Assert.Equal(600D, result.ZadVrabotuvanje)
        Assert.Equal(0D, result.DopPIO)
        Assert.Equal(14000D, result.ContributionsTotal)
        ' Tax base 50000 - 14000 - 10932 = 25068, 10% of it is 2506.8, and net is 50000 - 14000 -
        ' 2506.8 = 33493.2.
        Assert.Equal(25068D, result.TaxBase)
        Assert.Equal(2506.8D, result.PersonalTax)
        Assert.Equal(33493.2D, result.Net)
        Assert.Equal(33493.2D, result.EffectiveNet)
        Assert.Equal(176D, result.WorkingHours)
        Assert.Equal(22, result.WorkingDays)
    End Sub

    <Fact>
    Public Sub ContributionBaseIsHeldBetweenTheMinimumScaledByHoursAndTheMaximum()
        ' Below the minimum the shortfall is charged as well.
        Dim result = Calculate(New SalaryEmployeeInput With {.Gross_Sallary = 20000D})
        ' 20000 is under the 30000 minimum, so contributions fall on 20000 paid plus 10000
        ' additional: 18.8% gives 3760 and 1880, and all rates on 30000 give 8400.
        Assert.Equal(20000D, result.PaidContributionBase)
        Assert.Equal(10000D, result.AdditionalContributionBase)
        Assert.Equal(3760D, result.ZadPIO)
        Assert.Equal(1880D, result.DopPIO)
        Assert.Equal(750D, result.DopFZO)
        Assert.Equal(8400D, result.ContributionsTotal)
        ' Tax base 20000 - 8400 - 10932 = 668 gives 66.8, and net 20000 - 8400 - 66.8 = 11533.2
        ' bears the additional contributions as well.
        Assert.Equal(66.8D, result.PersonalTax)
        Assert.Equal(11533.2D, result.Net)

        ' Half the hours halve the minimum.
        result = Calculate(New SalaryEmployeeInput With {.Gross_Sallary = 20000D, .Working_Hours = 88D})
        ' 88 of 176 hours scales the minimum to 30000 × 88 / 176 = 15000, which 20000 exceeds, so
        ' nothing is added; 88 hours are 11 days of 8.
        Assert.Equal(15000D, result.MinimumBase)
        Assert.Equal(0D, result.AdditionalContributionBase)
        Assert.Equal(11, result.WorkingDays)

        ' Above the maximum only the maximum is charged.
        result = Calculate(New SalaryEmployeeInput With {.Gross_Sallary = 800000D})
        ' The maximum base is 720000, twelve times the average salary; 18.8% of it is 135360,
        ' while Gross still reports the full 800000.
        Assert.Equal(720000D, result.PaidContributionBase)
        Assert.Equal(135360D, result.ZadPIO)
        Assert.Equal(800000D, result.Gross)
    End Sub

    <Fact>
    Public Sub NegativeTaxBaseIsClampedToZeroTax()
        Dim result = Calculate(New SalaryEmployeeInput With {.Gross_Sallary = 12000D})

        ' 12000 - 8400 (contributions on the 30000 minimum) - 10932 is below zero, so base and tax
        ' are 0 and net is 12000 - 8400 = 3600.
        Assert.Equal(0D, result.TaxBase)
        Assert.Equal(0D, result.PersonalTax)
        Assert.Equal(3600D, result.Net)
    End Sub

    <Fact>
    Public Sub OverriddenAmountsReplaceTheCalculatedOnes()
        Dim result = Calculate(New SalaryEmployeeInput With {.Gross_Sallary = 50000D, .OverridePersonalTax = 1000D})

        ' The given tax replaces 2506.8 and net follows from it: 50000 - 14000 - 1000 = 35000.
        Assert.Equal(1000D, result.PersonalTax)
        Assert.Equal(35000D, result.Net)
    End Sub

    <Fact>
    Public Sub InvalidSettingsThrowBeforeAnyAmount()
        Dim invalid = Settings()
        ' A zero average salary must be rejected; Assert.Throws matches the exception type
        ' exactly, so another exception type fails the test.
        invalid.ProsecnaMesecnaPlata = 0D

        Assert.Throws(Of InvalidOperationException)(Sub() Call New SalaryCalculator().CalculateEmployee(New SalaryEmployeeInput With {.Gross_Sallary = 50000D}, invalid))
    End Sub

    <Fact>
    Public Sub GroupSkipsMissingPeopleAndNumbersTheRest()
        ' The Nothing entry is skipped, so the other two are numbered 1 and 2, with 70000 gross
        ' and 33493.2 + 11533.2 = 45026.4 net.
        Dim result = New SalaryCalculator().Calculate({New SalaryEmployeeInput With {.Gross_Sallary = 50000D}, Nothing, New SalaryEmployeeInput With {.Gross_Sallary = 20000D}}, Settings())

        Assert.Equal(2, result.EmployeesCount)
        Assert.Equal({1, 2}, result.Items.Select(Function(item) item.RedenBroj).ToArray())
        Assert.Equal(70000D, result.GrossTotal)
        Assert.Equal(45026.4D, result.NetTotal)
    End Sub

End Class

Public Class MpinXmlGeneratorTests

    <Fact>
    Public Sub XmlHoldsBothEmployeesWithTheirDetails()
        ' CreateTestMpinData supplies two employees, whose EMBG and contract number must appear in
        ' that order.
        Dim xml = New MpinXmlGenerator().GenerateXml(New MpinXmlGenerator().CreateTestMpinData())
        Dim document = XDocument.Parse(xml)

        Assert.Equal("MpinCalculation", document.Root.Name.LocalName)
        Assert.Equal("2", document.Root.Element("BrojVraboteni").Value)
        Dim employees = document.Root.Elements("MpinCalculationSt").ToList()
        Assert.Equal(2, employees.Count)
        Assert.Equal({"0101000000001", "0101000000002"}, employees.Select(Function(item) item.Element("VrabotenEmbg").Value).ToArray())
        Assert.Equal({"ДГВ-001", "ДГВ-002"}, employees.Select(Function(item) item.Element("MpinCalculationStDetail").Element("BrojDogovor").Value).ToArray())
        ' Checked on the raw string, since the declaration is not part of document.Root.
        Assert.StartsWith("<?xml version=""1.0"" encoding=""utf-8""?>", xml)
    End Sub

    <Fact>
    Public Sub CountThatDoesNotMatchTheEmployeesIsRejected()
        Dim data = New MpinXmlGenerator().CreateTestMpinData()
        ' Three declared against two employees; Throws(Of Exception) needs exactly
        ' System.Exception, and its message must name the field.
        data.BrojVraboteni = 3

        Dim failure = Assert.Throws(Of Exception)(Function() New MpinXmlGenerator().GenerateXml(data))
        Assert.Contains("BrojVraboteni", failure.Message)
    End Sub

    <Fact>
    Public Sub WebServiceXmlPutsTheUserFirstAndNeedsOne()
        Dim generator As New MpinXmlGenerator()
        ' The user name must be the root's first child, and a name of one space is rejected.
        Dim document = XDocument.Parse(generator.GenerateWebServiceXml(generator.CreateTestMpinData(), "korisnik"))

        Assert.Equal("KorisnickoIme", document.Root.Elements().First().Name.LocalName)
        Assert.Equal(2, document.Descendants("MpinCalculationSt").Count())
        Assert.Throws(Of Exception)(Function() generator.GenerateWebServiceXml(generator.CreateTestMpinData(), " "))
    End Sub

End Class

Public Class EInvoiceQueueStoreTests

    <Fact>
    Public Sub SavedDraftLoadsBackForItsCompany()
        ' The slash in the key must not reach the folder name, yet saving and loading still meet
        ' in the folder GetCompanyDirectory gives for the same key.
        Dim companyKey = "test/" & Guid.NewGuid().ToString("N")
        Dim draft As New EInvoiceDraft With {
            .CompanyKey = companyKey,
            .InvoiceNumber = "F-17",
            .InvoiceType = InvoiceType.CreditNote,
            .SourceUid = 42
        }
        Try
            ' SaveDraft returns the file's path, which must sit directly in the company's folder.
            Dim filePath = EInvoiceQueueStore.SaveDraft(draft)

            Assert.True(File.Exists(filePath))
            Assert.Equal(EInvoiceQueueStore.GetCompanyDirectory(companyKey), Path.GetDirectoryName(filePath))
            Assert.DoesNotContain("/", Path.GetFileName(EInvoiceQueueStore.GetCompanyDirectory(companyKey)))
            Dim loaded = Assert.Single(EInvoiceQueueStore.LoadDrafts(companyKey))
            Assert.Equal(draft.QueueId, loaded.QueueId)
            Assert.Equal("F-17", loaded.InvoiceNumber)
            Assert.Equal(InvoiceType.CreditNote, loaded.InvoiceType)
            Assert.Equal(42, loaded.SourceUid)
        Finally
            ' Deleting the folder recursively removes the drafts so runs do not pile up.
            Directory.Delete(EInvoiceQueueStore.GetCompanyDirectory(companyKey), True)
        End Try
    End Sub

    <Fact>
    Public Sub UnreadableFilesAreSkipped()
        Dim companyKey = Guid.NewGuid().ToString("N")
        Try
            EInvoiceQueueStore.SaveDraft(New EInvoiceDraft With {.CompanyKey = companyKey, .InvoiceNumber = "F-1"})
            ' A file with invalid JSON in the same folder must be skipped, not fail the load; a
            ' key never saved gives an empty list.
            File.WriteAllText(Path.Combine(EInvoiceQueueStore.GetCompanyDirectory(companyKey), "broken.json"), "{not json")

            Assert.Equal("F-1", Assert.Single(EInvoiceQueueStore.LoadDrafts(companyKey)).InvoiceNumber)
            Assert.Empty(EInvoiceQueueStore.LoadDrafts(Guid.NewGuid().ToString("N")))
        Finally
            Directory.Delete(EInvoiceQueueStore.GetCompanyDirectory(companyKey), True)
        End Try
    End Sub

    <Fact>
    Public Sub SavingADraftAgainKeepsItsCreationTime()
        Dim companyKey = Guid.NewGuid().ToString("N")
        Try
            EInvoiceQueueStore.SaveDraft(New EInvoiceDraft With {.CompanyKey = companyKey, .InvoiceNumber = "F-2"})
            Dim saved = Assert.Single(EInvoiceQueueStore.LoadDrafts(companyKey))
            Dim createdAt = saved.CreatedAt

            ' Saving the loaded draft again must keep the CreatedAt from the first save.
            EInvoiceQueueStore.SaveDraft(saved)

            Assert.Equal(createdAt, Assert.Single(EInvoiceQueueStore.LoadDrafts(companyKey)).CreatedAt)
        Finally
            Directory.Delete(EInvoiceQueueStore.GetCompanyDirectory(companyKey), True)
        End Try
    End Sub

End Class

Public Class DocumentAmountTests

    <Fact>
    Public Sub AdditionalCostTotalKeepsTheFraction()
        ' 2.5 per unit × 2 = 5; a per-unit amount cut to a whole number would give 4 or 6.
        Dim item As New DocumentXItem With {.Additionally = 2.5D, .Quantity = 2D}

        Assert.Equal(5D, item.Additionally_Total)
    End Sub

    <Fact>
    Public Sub ArchivedForexAmountsReadAlikeUnderACommaCulture()
        Dim culture = Globalization.CultureInfo.CurrentCulture
        Globalization.CultureInfo.CurrentCulture = Globalization.CultureInfo.GetCultureInfo("mk-MK")
        Try
            ' Under mk-MK the archived 7.5 must still read as 7.5, not as 75 or a parse error.
            Dim row As New Controls.Incoming.IncomingArchiveItemRow(Nothing, New DocumentXItem(), Newtonsoft.Json.Linq.JObject.Parse("{""Price_In_Foreign"": 7.5}"))

            Assert.Equal(7.5D, row.Price_In_Foreign)
        Finally
            Globalization.CultureInfo.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub ItemWithATaxRateButNoPurchasePriceHasNoInputTax()
        ' A rate of 18 with no purchase price gives 0 input tax whatever the quantity.
        Dim item As New DocumentXItem With {.Tax_In = 18D, .Quantity = 2D}

        Assert.Equal(0D, item.Tax_In_Amount)
    End Sub

End Class

Public Class AmountTests

    <Fact>
    Public Sub BusTicketAmountUsesAFractionalRate()
        ' (20 + 100) × 1.5 = 180, so the rate's fraction must not be dropped.
        Dim ticket As New BusTicket(Nothing) With {.Stanicna = 20D, .Cena = 100D, .Rate = 1.5D}
        Assert.Equal(180D, ticket.Amount)
    End Sub

    <Fact>
    Public Sub CashEntryKeepsItsCents()
        Dim entry = Assert.Single(Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of Cash_Item))("[{""incoming"": 12.75, ""outgoing"": 0.5}]"))
        ' Equal(Of Object) compares boxed values, so the property must hold Decimal 12.75, not an
        ' equal number of another type.
        Assert.Equal(Of Object)(12.75D, entry.Incoming)
        Assert.Equal(Of Object)(0.5D, entry.Outgoing)
    End Sub

    <Fact>
    Public Sub RelationPriceForAStudentOrAnotherTicketType()
        Dim prices As New RelationPrices
        ' The id joins the two numbers given to GetPrice; asking with 7 and 3 still finds it, one
        ' way for a student gives Price_Student 200, return gives Returning_Student 350, and a
        ' reservation gives 0.
        prices.List.Add(New RelationPrice With {.ID = "3-7", .Price = 300D, .Price_Student = 200D, .Returning_Student = 350D})

        Assert.Equal(200D, prices.GetPrice(7, 3, Ticket_Type.EdenPravec, PatnikVozrast.Student))
        Assert.Equal(350D, prices.GetPrice(3, 7, Ticket_Type.Povratna, PatnikVozrast.Student))
        Assert.Equal(0D, prices.GetPrice(3, 7, Ticket_Type.Rezervacija, PatnikVozrast.Vozrasen))
    End Sub

End Class

Public Class RootDataTests

    <Fact>
    Public Sub ConnectionReadsItsMapCoordinates()
        ' Both JSON numbers must come back as the same Decimal values.
        Dim connection = Newtonsoft.Json.JsonConvert.DeserializeObject(Of User_Connection)("{""Map_X"": 41.99, ""Map_Y"": 21.43}")

        Assert.Equal({41.99D, 21.43D}, {connection.Map_X, connection.Map_Y})
    End Sub

    <Fact>
    Public Sub CampaignFilterFindsACampaignByName()
        Dim campaigns As New Time_Range_Campaigns(Nothing)
        campaigns.AddItem(New Time_Range_Campaign(Nothing) With {.ID = 1, .Name = "Летна акција"})
        campaigns.AddItem(New Time_Range_Campaign(Nothing) With {.ID = 2, .Name = "Зимска акција"})

        ' Filter builds a RowFilter expression for the DataView over ItemsToDatatable; "Летна"
        ' must match campaign 1 only.
        Dim view As New DataView(campaigns.ItemsToDatatable()) With {.RowFilter = campaigns.Filter("Летна")}

        Assert.Equal(1, CInt(Assert.Single(view.Cast(Of DataRowView)())("id")))
    End Sub

End Class

Public Class TotalsTests

    <Fact>
    Public Sub ClerkReportWithoutFivePercentTicketsGivesBaseAndTax()
        Dim report As New User_Report(Nothing) With {.User_ID = 7}
        ' 118 with 18% tax splits as 118 / 1.18 = 100 base and 18 tax.
        report.Tickets.Add(New BusTicket(Nothing) With {.User_ID = 7, .Tax = 18, .Stanicna = 0, .Cena = 118})

        Assert.Equal(100D, report.Base_Amount)
        Assert.Equal(18D, report.Tax_Amount)
    End Sub

    <Fact>
    Public Sub VoucherTotalsKeepTheCents()
        ' 10.25 + 20.25 = 30.5 incoming and 0.5 outgoing, so the totals must keep the cents.
        Dim voucher As New Warrant With {.Items = New Warrant_Items(Nothing, 0)}
        voucher.Items.List.Add(New Warrant_Item With {.Incoming = 10.25D})
        voucher.Items.List.Add(New Warrant_Item With {.Incoming = 20.25D, .Outgoing = 0.5D})

        Assert.Equal(30.5D, voucher.Incoming)
        Assert.Equal(0.5D, voucher.Outgoing)
    End Sub

End Class
