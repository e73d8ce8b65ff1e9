/*
 * Runs the management-report mode of the finance dialog and builds the staff rate, accrual and
 * payout entry forms. The first ManagementReport call only switches the dialog into report mode
 * and builds the filter fields and a printer picker. Each later call checks the filters in
 * ManagementFilters, fetches through FetchManagement, and RenderManagement writes the totals and
 * groups into _managementRows. EnableManagementReport sets visibility and enabled states from
 * _mode, _busy, _closed, the permission flags and whether _managementResult holds a rendered
 * report. ManagementPrint fetches again and prints only when the CSV hash still matches the report
 * on screen.
 */
using Microsoft.UI.Windowing;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Threading.Tasks;
using TranslateX;

namespace Almanac;

internal sealed partial class CenterFinanceDialog
{
    /// <summary>
    /// The report button shows whenever ReportAllowed is true, in any mode, so it is also the way
    /// into report mode. Export and print appear only in report mode and need a rendered result;
    /// print also needs a printer name selected. The editing buttons, reason and confirm are hidden
    /// while in report mode.
    /// </summary>
    private void EnableManagementReport()
    {
        var management = _mode == "management_report";
        _managementReport.Visibility = ReportAllowed ? Visibility.Visible : Visibility.Collapsed;
        _managementReport.IsEnabled = !_busy && !_closed && ReportAllowed;
        _managementExport.Visibility = management && ReportAllowed
            ? Visibility.Visible : Visibility.Collapsed;
        _managementExport.IsEnabled = management && !_busy && !_closed &&
            _managementResult is not null && ExportAllowed;
        _managementPrint.Visibility = management && ReportAllowed
            ? Visibility.Visible : Visibility.Collapsed;
        _managementPrint.IsEnabled = management && !_busy && !_closed &&
            _managementResult is not null && ExportAllowed && _managementPrinter?.SelectedItem is string;
        // _managementPrinter stays null until the first ManagementReport call builds the report
        // form.
        if (_managementPrinter is not null)
        {
            _managementPrinter.IsEnabled = !_busy && !_closed;
        }
        _reason.Visibility = management ? Visibility.Collapsed : Visibility.Visible;
        _confirm.Visibility = management ? Visibility.Collapsed : Visibility.Visible;
        foreach (var item in new[]
        {
            _previewButton, _save, _issue, _withdraw, _allocate, _reverse, _refund,
            _match, _unmatch, _history, _print,
        })
        {
            item.Visibility = management ? Visibility.Collapsed : Visibility.Visible;
        }
        // In report mode every field in _fields is enabled under the same conditions as the report
        // button; outside report mode this method leaves field states alone.
        if (management)
        {
            _recover.Visibility = Visibility.Collapsed;
            foreach (var field in _fields.Values)
            {
                field.IsEnabled = !_busy && !_closed && ReportAllowed;
            }
        }
    }

    /// <summary>
    /// Refuses to run outside report mode. ExportRange checks the from/until pair, then until is
    /// compared ordinally with the business date, so an end date later than the business day
    /// throws. A location id of 0 means all locations and is always used when the location service
    /// is absent.
    /// </summary>
    private (string From, string Until, long ProgramId, long LocationId) ManagementFilters()
    {
        if (!ReportAllowed || _mode != "management_report") throw new DesktopAccessException();
        var from = Value("reportFrom");
        var until = Value("reportUntil");
        CenterFinanceContract.ExportRange(from, until);
        if (string.CompareOrdinal(until, _businessDay) > 0) throw new AlmanacValueException(false);
        return (from,
            until,
            Number("reportProgram", true),
            _locationsAvailable ? Number("reportLocation", true) : 0);
    }

    /// <summary>
    /// Only the location-aware service takes a location id; both calls pass 0 as the fourth
    /// argument.
    /// </summary>
    private Task<JObject> FetchManagement((string From, string Until, long ProgramId,
        long LocationId) filters)
    {
        return _locationsAvailable
            ? _locationService.ReportAsync(filters.From, filters.Until,
                filters.ProgramId, 0, filters.LocationId)
            : _service.ReportAsync(filters.From, filters.Until, filters.ProgramId, 0);
    }

    /// <summary>
    /// Works in two phases: while not yet in report mode it builds the empty filter form and
    /// returns without loading data; once in report mode each call loads and renders the report.
    /// </summary>
    private async Task ManagementReport()
    {
        if (!ReportAllowed) throw new DesktopAccessException();
        if (_mode != "management_report")
        {
            // The service calls are awaited before any dialog state changes, so closing the dialog
            // during them leaves the previous mode untouched.
            var options = await _service.OptionsAsync();
            var sources = _locationsAvailable
                ? await _locationService.SourcesAsync(0) : null;
            if (_closed) return;
            // _loading stays true while the form is rebuilt and is reset in finally even if
            // building a field throws.
            _loading = true;
            try
            {
                ResetFields();
                _options = options;
                // This business date is the upper limit that ManagementFilters enforces on the end
                // date.
                _businessDay = options.Value<string>("businessDate")!;
                _mode = "management_report";
                _id = 0;
                _view = null;
                _managementResult = null;
                _managementRows.Children.Clear();
                _summary.Children.Clear();
                Text(_summary, T("Управен финансиски извештај"));
                Text(_fieldsHost,
                    T("Датумите избираат активни документи според деловниот датум, а за задолжување според почетокот на услугата. Салдата се тековни во моментот на генерирање, не историски салда на крајот на периодот."));
                DateField("reportFrom", "Извештај од", null);
                DateField("reportUntil", "Извештај до", null);
                // Option "0" stands for all programs plus unallocated funds; program ids are
                // written as invariant-culture strings.
                Choice("reportProgram", "Програма", [
                    ("0", T("Сите програми и нераспределени средства")),
                    .. ((JArray)options["programs"]!).OfType<JObject>().Select(p => (p.Value<long>("id").ToString(CultureInfo.InvariantCulture), p.Value<string>("name")!)),
                ], "0");
                // sources is null when locations are unavailable, so no location filter is built.
                if (sources is not null)
                {
                    Choice("reportLocation", "Локација", [
                        ("0", T("Сите локации и неевидентирани извори")),
                        .. ((JArray)sources["locations"]!).OfType<JObject>().Select(l => (l.Value<long>("id").ToString(CultureInfo.InvariantCulture), l.Value<string>("name")!)),
                    ], "0");
                }
                Text(_fieldsHost,
                    T("Повторно притиснете Управен финансиски извештај за да ги вчитате податоците. Фактурираното, задолжувањата и приливите се одделни мерки и не се собираат како приход."));
                // Lists installed printer names as strings, which is what ManagementPrint and the
                // print-button check expect from SelectedItem.
                var printer = new ComboBox { Header = T("Печатач"), MinWidth = 300 };
                _managementPrinter = printer;
                Id(printer, "FinanceManagementPrinter");
                foreach (string installedPrinter in
                    System.Drawing.Printing.PrinterSettings.InstalledPrinters)
                {
                    printer.Items.Add(installedPrinter);
                }
                // Changing the printer calls Enable so the button states can be worked out again.
                printer.SelectionChanged += (_, _) => Enable();
                _fieldsHost.Children.Add(printer);
                // _managementRows is added after the filters, so rendered results appear below
                // them.
                _fieldsHost.Children.Add(_managementRows);
            }
            finally { _loading = false; }
            return;
        }
        // The old result is cleared before the await, so export and print stay disabled while the
        // new data loads.
        var filters = ManagementFilters();
        _managementResult = null;
        _managementRows.Children.Clear();
        var result = await FetchManagement(filters);
        // The fetched data is dropped if the dialog closed or report permission was lost during
        // the request.
        if (_closed || !ReportAllowed) return;
        RenderManagement(result);
    }

    /// <summary>
    /// Stores the result as the current report, adds any missing location options, then rewrites
    /// every row of the report text.
    /// </summary>
    private void RenderManagement(JObject result)
    {
        _managementResult = result;
        // Locations that appear in the result groups but not in the dropdown are appended. An
        // entry is skipped when a ComboBoxItem with the same Tag string already exists, so
        // repeated groups for one location add it only once.
        if (_locationsAvailable &&
            _fields.GetValueOrDefault("reportLocation") is ComboBox locationChoice)
        {
            _loading = true;
            try
            {
                foreach (var group in ((JArray)result["groups"]!).OfType<JObject>()
                    .Select(item => item["dimensions"]!)
                    .Where(dimension => dimension.Value<long>("locationId") != 0))
                {
                    var id = group.Value<long>("locationId").ToString(CultureInfo.InvariantCulture);
                    if (!locationChoice.Items.OfType<ComboBoxItem>()
                        .Any(item => Equals(item.Tag, id)))
                    {
                        locationChoice.Items.Add(new ComboBoxItem
                        {
                            Tag = id,
                            Content = group.Value<string>("locationName"),
                        });
                    }
                }
            }
            finally { _loading = false; }
        }
        // The program line uses the caption of the selected program and falls back to "#" plus the
        // result's programId when nothing is selected.
        _managementRows.Children.Clear();
        Text(_managementRows, T("Назив на установата") + ": " + _navigation.School.Short_Name);
        Text(_managementRows, T("Програма") + ": " +
            ((((_fields.GetValueOrDefault("reportProgram") as ComboBox)?.SelectedItem)
                as ComboBoxItem)?.Content?.ToString()
            ?? "#" + result.Value<long>("programId")));
        Text(_managementRows, T("Документи") + ": " + result.Value<long>("recordCount") +
            " · " + T("Ставки") + ": " + result.Value<long>("rowCount"),
            "FinanceManagementCount");
        Text(_managementRows, T("Генерирано") + ": " +
            result.Value<string>("generatedAtUtc") + " · " +
            result.Value<string>("from") + " – " + result.Value<string>("until"),
            "FinanceManagementGenerated");
        Text(_managementRows, T(_locationsAvailable
            ? "Локациите се од одобрени финансиски распределби. Изворите без распределба се неевидентирани. Нераспределените приливи и поврати не се приход по програма. Ова не е сметководствен биланс или даночна пријава."
            : "Локацијата не е зачувана во старите финансиски извори и се прикажува како неевидентирана. Нераспределените приливи и поврати не се припишуваат на програма. Овој извештај не е сметководствен биланс или даночна пријава."));
        Text(_managementRows, T("Вкупни мерки"), "FinanceManagementTotals");
        // Overall totals list every measure in ReportMeasures, zeros included; the group sections
        // below print only non-zero measures.
        foreach (var key in CenterFinanceContract.ReportMeasures)
        {
            Text(_managementRows,
                T(ManagementCaption(key)) + ": " + ManagementAmount(result["totals"]!.Value<long>(key)),
                "FinanceManagementTotal-" + key);
        }
        foreach (var group in ((JArray)result["groups"]!).OfType<JObject>())
        {
            var dimensions = (JObject)group["dimensions"]!;
            // An id of 0 in any dimension means unallocated or unrecorded, and a fixed caption
            // replaces the name.
            var program = dimensions.Value<long>("programId") == 0
                ? T("Нераспределено по програма") : dimensions.Value<string>("programName")!;
            var period = dimensions.Value<long>("periodId") == 0
                ? T("Нераспределено по период") : dimensions.Value<string>("periodName")!;
            var location = dimensions.Value<long>("locationId") == 0
                ? T("Локација: неевидентирана")
                : T("Локација") + ": " + dimensions.Value<string>("locationName");
            Text(_managementRows, program + " · " + period + " · " + location);
            foreach (var key in CenterFinanceContract.ReportMeasures)
            {
                if (group["totals"]!.Value<long>(key) != 0)
                {
                    Text(_managementRows,
                        T(ManagementCaption(key)) + ": " +
                        ManagementAmount(group["totals"]!.Value<long>(key)));
                }
            }
        }
        // The hash shown here is the value ManagementPrint compares to detect changes.
        Text(_managementRows, "SHA-256: " + result.Value<string>("csvSha256"), "FinanceManagementHash");
    }

    /// <summary>
    /// Maps a measure key to its caption. An unknown key throws, so every key in ReportMeasures
    /// needs a case here.
    /// </summary>
    internal static string ManagementCaption(string key) => key switch
    {
        "chargedGross" => "Издадени задолжувања",
        "chargeAllocated" => "Распределено кон задолжувања",
        "chargeCredited" => "Кредитирани задолжувања",
        "chargeOutstanding" => "Тековни побарувања",
        "invoicedGross" => "Фактурирано бруто",
        "invoicedNet" => "Фактурирано нето",
        "invoicedTax" => "Фактуриран данок",
        "creditedGross" => "Кредитирано бруто",
        "creditedNet" => "Кредитирано нето",
        "creditedTax" => "Кредитиран данок",
        "receivedGross" => "Евидентирани приливи",
        "receiptAllocated" => "Распределени приливи",
        "receiptAvailable" => "Расположливи средства",
        "refundPaid" => "Евидентирани поврати",
        "staffAccrued" => "Наставнички пресметки",
        "staffPayable" => "Тековни наставнички обврски",
        "staffPaid" => "Евидентирани наставнички исплати",
        _ => throw new AlmanacValueException(false),
    };

    /// <summary>
    /// Amounts arrive in minor units and are divided by 100 as decimal: 123456 becomes 1234.56 and
    /// -5 becomes -0.05, formatted with the language's culture separators and followed by " MKD".
    /// </summary>
    private string ManagementAmount(long minor)
        => (minor / 100m).ToString("0.00", AlmanacValues.Culture(_language)) + " MKD";

    /// <summary>
    /// Fetches the report again and prints only if its CSV hash equals the hash of the report on
    /// screen.
    /// </summary>
    private async Task ManagementPrint()
    {
        if (!ExportAllowed || _managementPrinter?.SelectedItem is not string printer ||
            _managementResult is null)
        {
            throw new DesktopAccessException();
        }
        var filters = ManagementFilters();
        var previousHash = _managementResult.Value<string>("csvSha256");
        // The result is cleared before the await; if the dialog closes or a permission is lost
        // meanwhile, the exception leaves the result null and the rows empty.
        _managementResult = null;
        _managementRows.Children.Clear();
        var refreshed = await FetchManagement(filters);
        if (_closed || !ReportAllowed || !ExportAllowed)
            throw new DesktopAccessException();
        RenderManagement(refreshed);
        // If the data changed, the new report stays on screen with a notice and nothing is
        // printed. A second print press compares against this new hash and goes through unless the
        // data changes again.
        if (previousHash != refreshed.Value<string>("csvSha256"))
        {
            Text(_managementRows,
                T("Извештајот се промени. Прегледајте го и повторно потврдете печатење."));
            return;
        }
        // The role must hold financial export access before any printing happens.
        SensitiveDataAccess.Require(_navigation.School.Role, "financial",
            SensitiveDataAccess.Operation.Export);
        // The institution name is added to a deep clone, so _managementResult keeps the fetched
        // data unchanged.
        var displayReport = (JObject)refreshed.DeepClone();
        displayReport["institutionDisplayName"] = _navigation.School.Short_Name;
        await DesktopDocumentPrint.PrintSnapshotAsync(
            CenterFinanceReportPrint.Document(displayReport, _language), printer);
        Text(_managementRows, T("Управниот извештај е испратен кон избраниот печатач."),
            "FinanceManagementPrinted");
    }
    /// <summary>
    /// Builds the form for the staff entity in _entity: staff_rate, staff_accrual, and in the else
    /// branch any other entity, treated as a payout. input is null for a new record, and Input then
    /// returns an empty string for every key.
    /// </summary>
    private void RenderStaffFinance(JObject? input)
    {
        string Input(string key) => input?.Value<string>(key) ?? "";
        // Both collections are cleared first, so rendering again does not pile up ids from an
        // earlier record.
        _staffAccrualIds.Clear();
        _staffChoices.Clear();
        if (input?["accrualIds"] is JArray accrualIds)
            foreach (var id in accrualIds) _staffAccrualIds.Add(id.Value<long>());
        Text(_fieldsHost, T("Договорниот износ се внесува со евидентирана основа. Нема автоматска даночна пресметка или банкарски трансфер. Исплатата е посебен запис за реално извршена исплата."));
        switch (_entity)
        {
            // Only rates and payouts get a teacher picker; an accrual is tied to a teacher through
            // its rate.
            case "staff_rate" or "staff_payout":
                Choice("staffId", "Наставник", ((JArray)_options!["staffMembers"]!)
                    .OfType<JObject>().Select(s =>
                    (s.Value<long>("id").ToString(CultureInfo.InvariantCulture), s.Value<string>("name")!)),
                    Input("staffId"));
                break;
        }
        if (_entity == "staff_rate")
        {
            Choice("programId", "Програма", ((JArray)_options!["programs"]!)
                .OfType<JObject>().Select(s =>
                    (s.Value<long>("id").ToString(CultureInfo.InvariantCulture), s.Value<string>("name")!)),
                Input("programId"));
            Choice("model", "Договорен модел", [
                ("per_hour", T("По астрономски час")), ("per_session", T("По одржан термин")),
                ("per_group_session", T("По одржан термин на групата")),
            ], Input("model"));
            // For an existing record the amount must be an invariant decimal string; it is shown
            // with two decimals in the user's culture, so "1500.5" appears as 1500.50 with the
            // culture's separator.
            Field("amount", "Договорен износ (ден.)", 12,
                input is null ? "" : decimal.Parse(Input("amount"), CultureInfo.InvariantCulture)
                    .ToString("0.00", AlmanacValues.Culture(_language)));
            DateField("validFrom", "Важи од", Input("validFrom"));
            DateField("validUntil", "Важи до", Input("validUntil"));
            Text(_fieldsHost, T("Часовниот модел користи точни минути од заверениот термин и заокружува на две децимали. Групниот модел е една договорена исплата за термин, независно од бројот на деца."));
        }
        else if (_entity == "staff_accrual")
        {
            // At first the rate choice holds only the saved id, labelled "#id", or nothing at all.
            // The load button replaces it with the fetched rate list and keeps the current
            // selection.
            var rateId = Input("staffRateId");
            Choice("staffRateId", "Одобрен наставнички модел",
                rateId.Length > 0 ? [(rateId, "#" + rateId)] : [], rateId);
            var load = new Button();
            Wire(load, "Вчитај одобрени наставнички модели", "FinanceLoadStaffRates",
                async () =>
                {
                var view = await _service.ForUpdateAsync("staff_rate", 0);
                var items = (JArray)view["items"]!;
                var current = Value("staffRateId");
                Choice("staffRateId", "Одобрен наставнички модел", items.OfType<JObject>().Select(r =>
                        {
                            var id = r.Value<long>("id").ToString(CultureInfo.InvariantCulture);
                            return (id, "#" + id + " " + r.Value<string>("model") + " · " +
                                r.Value<string>("validFrom"));
                        }), current);
                });
            _fieldsHost.Children.Add(load);
            // Only terms whose status is "completed" can be chosen.
            Choice("termId", "Термин", ((JArray)_options!["billingTerms"]!).OfType<JObject>()
                .Where(t => t.Value<string>("status") == "completed")
                .Select(t => (t.Value<long>("id").ToString(CultureInfo.InvariantCulture),
                    t.Value<string>("date") + " · " + t.Value<string>("title"))), Input("termId"));
            // Returning here means accruals never get the basis reference and basis hash fields
            // added at the end.
            return;
        }
        else
        {
            DateField("date", "Датум на евиденција", Input("date"));
            Choice("method", "Начин на евиденција", [
                ("bank", T("Банкарска уплата")), ("cash", T("Готовина")),
            ], Input("method"));
            Field("bankAccount", "Банкарска сметка", 80,
                Input("bankAccount"));
            Field("reference", "Банкарска / документна референца",
                120, Input("reference"));
            // Accrual ids already linked to the payout are listed as plain text, one line each.
            foreach (var id in _staffAccrualIds)
            {
                Text(_fieldsHost, T("Наставничка пресметка") + " #" + id);
            }
            var load = new Button();
            // Loading replaces the accrual choice with the fetched accruals, labelled by period
            // and outstanding net amount, and no accrual is selected.
            Wire(load, "Избери одобрени наставнички пресметки", "FinanceLoadStaffAccruals",
                async () =>
                {
                var view = await _service.ForUpdateAsync("staff_accrual", 0);
                Choice("staffAccrualId", "Одобрена наставничка пресметка",
                    ((JArray)view["items"]!).OfType<JObject>().Select(a =>
                    {
                        var id = a.Value<long>("id");
                        return (id.ToString(CultureInfo.InvariantCulture),
                            a.Value<string>("periodStart") + "–" + a.Value<string>("periodEnd") +
                            " · " + ManagementAmount(
                                a.Value<long>("outstandingNetMinor")));
                    }),
                    "");
                });
            _fieldsHost.Children.Add(load);
            // The paid confirmation starts unchecked for a new payout.
            BillingCheck("fundsPaid", "Потврдувам дека исплатата е реално извршена.",
                input?.Value<bool>("fundsPaid") ?? false);
        }
        // The basis fields are shared by rates and payouts; the hash field allows at most 64
        // characters.
        Field("basisReference", "Договорна / исплатна основа", 250,
            Input("basisReference"));
        Field("basisSha256", "SHA-256 на евидентираната основа", 64, Input("basisSha256"));
    }
}
