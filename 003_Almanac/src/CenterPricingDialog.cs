/*
 * Shows a modal dialog for browsing, drafting, approving and withdrawing center price lists, which
 * are held as JSON by CenterPricingService. Every button and the filter run their work through
 * Run, which keeps one action at a time with the _busy flag, shows failures in the error bar and
 * recomputes control states through Enable. List, Open and New each load a new JSON preview into
 * _preview and switch the body between the row list and the edit form. Apply copies the preview
 * into the form, and ReadFields validates and converts it back for Save. After the dialog closes,
 * Invalidate makes every awaited continuation return early.
 */
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Automation;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Controls.Primitives;
using Microsoft.UI.Xaml.Media;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Threading.Tasks;
using TranslateX;
using Windows.Foundation;
using Windows.System;

namespace Almanac
{
    sealed class CenterPricingDialog
    {
        /// <summary>
        /// _scope keys the pending-write record in WriteRecovery by user, module, company and
        /// action. _writeAllowed comes from the role's write permission on financial data and is
        /// checked again before every write.
        /// </summary>
        readonly CenterPricingService _service; readonly LanguageX _language; readonly string _scope; readonly bool _writeAllowed;
        /// <summary>
        /// _busy is set while Run executes and _closed after the dialog closes. _loading mutes the
        /// change handlers while code fills controls. _creation marks a new draft, and _replacement
        /// a new version of an approved price. _dirty means the form differs from the saved fields.
        /// _fresh is cleared by any failure, which blocks writes until a reload succeeds.
        /// </summary>
        readonly ContentDialog _dialog; JObject _preview; bool _busy, _closed, _loading, _creation, _replacement, _dirty, _fresh;
        string T(string s) => KindergartenService.Translate(s, _language);
        /// <summary>
        /// For a replacement, the loaded item is the approved source, so it serves as the parent.
        /// Otherwise the parent, if any, comes from the preview's "parent" node.
        /// </summary>
        JObject Item => _preview?["item"] as JObject; JObject Parent => _replacement ? Item : _preview?["parent"] as JObject;
        /// <summary>
        /// Returns an empty string when nothing is selected, so the TryParse and comparison checks
        /// on tags simply fail.
        /// </summary>
        static string Tag(ComboBox box) => (box.SelectedItem as ComboBoxItem)?.Tag?.ToString() ?? "";
        readonly StackPanel _body = new() { Spacing = 12, MinWidth = 500 };
        readonly InfoBar _error = new() { IsClosable = false };
        readonly StackPanel _rows = new() { Spacing = 10 }, _form = new() { Spacing = 10 }, _summary = new() { Spacing = 6 };
        readonly ComboBox _filter = new(), _program = new(), _unit = new(), _kind = new();
        readonly TextBox _code = new() { MaxLength = 40 }, _name = new() { MaxLength = 150 }, _amount = new() { MaxLength = 12 }, _units = new() { MaxLength = 5 }, _reason = new() { MaxLength = 1000, AcceptsReturn = true, TextWrapping = TextWrapping.Wrap };
        readonly CalendarDatePicker _from = new(), _until = new();
        readonly CheckBox _confirm = new();
        readonly Button _create = new(), _refresh = new(), _back = new(), _save = new(), _approve = new(), _withdraw = new(), _history = new(), _status = new();
        /// <summary>
        /// _mode is "list" or "form". _state remembers the last listed filter so that Back and
        /// Refresh return to it.
        /// </summary>
        string _mode = "list", _state = "all";
        internal CenterPricingDialog(SchoolModuleNavigation n, LanguageX language, XamlRoot root, ElementTheme theme)
        {
            _language = language; _service = new(n.User, n.School); _writeAllowed = SensitiveDataAccess.Allows(n.School.Role, "financial", SensitiveDataAccess.Operation.Write);
            _scope = WriteRecovery.Scope(n.User.Username, "almanac.kindergarten", new JObject { ["companyGuid"] = n.School.Company_ID, ["action"] = "center_price_status" });
            _body.Children.Add(_error); _body.Children.Add(new TextBlock { Text = T("Ценовникот е понуда во денари. Одобрувањето не создава фактура, фискална сметка или уплата."), TextWrapping = TextWrapping.Wrap });
            _filter.Header = T("Состојба");
            foreach (var option in new[] { ("all", "Сите"), ("draft", "Нацрт"), ("approved", "Одобрено"), ("superseded", "Заменето"), ("withdrawn", "Повлечено") }) Choice(_filter, option.Item1, option.Item2);
            _filter.SelectedIndex = 0; Id(_filter, "PriceFilter"); _body.Children.Add(_filter);
            // The _loading check keeps the programmatic filter change inside List from starting a
            // second reload.
            _filter.SelectionChanged += async delegate { if (!_loading && !_busy && _mode == "list") await Run(() => List(Tag(_filter))); };
            Button(_create, "Нов ценовник", "PriceNew", () => New()); Button(_refresh, "Освежи", "PriceRefresh", Refresh); Button(_back, "Назад кон ценовници", "PriceBack", () => List(_state)); Button(_status, "Провери статус", "PriceStatus", Status);
            _body.Children.Add(_rows); _body.Children.Add(_form); _form.Children.Add(_summary);
            Field(_code, "Код на ценовник (латиница)", "PriceCode"); Field(_name, "Назив", "PriceName");
            _program.Header = T("Програма"); Id(_program, "PriceProgram"); _form.Children.Add(_program);
            _unit.Header = T("Единица на цена"); foreach (var option in new[] { ("course", "По курс"), ("month", "Месечно"), ("session", "По час"), ("package", "Пакет часови") }) Choice(_unit, option.Item1, option.Item2); Id(_unit, "PriceUnit"); _form.Children.Add(_unit);
            _kind.Header = T("Платено или бесплатно"); Choice(_kind, "paid", "Платено"); Choice(_kind, "free", "Бесплатно"); Id(_kind, "PriceKind"); _form.Children.Add(_kind);
            Field(_amount, "Вкупна цена (ден.)", "PriceAmount");
            Text(_form, T("Износот е без разделувачи за илјади и со најмногу две децимали. Кај пакет, тоа е вкупната цена на пакетот."));
            Field(_units, "Часови во пакет", "PricePackageUnits");
            _from.Header = T("Важи од"); _until.Header = T("Важи до"); ValueControls.Apply(_from, language); ValueControls.Apply(_until, language); Id(_from, "PriceFrom"); Id(_until, "PriceUntil");
            _form.Children.Add(_from); _form.Children.Add(_until); Field(_reason, "Причина", "PriceReason");
            _confirm.Content = T("Ги прегледав цената, важноста и последиците"); Id(_confirm, "PriceConfirm"); _form.Children.Add(_confirm);
            _confirm.Checked += (_, _) => Enable(); _confirm.Unchecked += (_, _) => Enable();
            ButtonInForm(_save, "Зачувај нацрт", "PriceSave", () => Save(_creation ? "create" : "update")); ButtonInForm(_approve, "Одобри цена", "PriceApprove", () => Save("approve")); ButtonInForm(_withdraw, "Повлечи ценовник", "PriceWithdraw", () => Save("withdraw")); ButtonInForm(_history, "Историја на ценовникот", "PriceHistory", () => History());
            foreach (var box in new[] { _code, _name, _amount, _units }) box.TextChanged += (_, _) => Changed();
            // Editing the reason revokes the confirmation, so approve and withdraw always need a
            // new tick after the reason changes.
            _reason.TextChanged += (_, _) => { if (!_loading) _confirm.IsChecked = false; Enable(); };
            // Switching away from package clears the unit count, and choosing free writes a zero
            // amount in the UI culture. These resets are skipped while Apply fills the form, so
            // saved values are not overwritten.
            _program.SelectionChanged += (_, _) => { DefaultDates(); Changed(); }; _unit.SelectionChanged += (_, _) => { if (!_loading && Tag(_unit) != "package") _units.Text = ""; Changed(); }; _kind.SelectionChanged += (_, _) => { if (!_loading) _amount.Text = Tag(_kind) == "free" ? 0m.ToString("0.00", AlmanacValues.Culture(_language)) : ""; Changed(); };
            _from.DateChanged += (_, _) => Changed(); _until.DateChanged += (_, _) => Changed();
            _dialog = new ContentDialog { Title = T("Ценовници на центарот"), XamlRoot = root, RequestedTheme = theme, Content = new ScrollViewer { Content = _body, MaxHeight = 680 }, CloseButtonText = T("Затвори") };
            // The dialog cannot close while an action is running, so Invalidate never runs in the
            // middle of a write.
            _dialog.Closing += (_, a) => { if (_busy) a.Cancel = true; };
        }
        static void Id(DependencyObject c, string id) => AutomationProperties.SetAutomationId(c, id);
        void Choice(ComboBox c, string tag, string caption) => c.Items.Add(new ComboBoxItem { Tag = tag, Content = T(caption) });
        void Field(TextBox f, string caption, string id) { f.Header = T(caption); Id(f, id); _form.Children.Add(f); }
        void WireButton(Button b, string caption, string id, Func<Task> action) { b.Content = T(caption); Id(b, id); b.Click += async (_, _) => await Run(action); }
        void Button(Button b, string caption, string id, Func<Task> action) { WireButton(b, caption, id, action); _body.Children.Add(b); }
        void ButtonInForm(Button b, string caption, string id, Func<Task> action) { WireButton(b, caption, id, action); _form.Children.Add(b); }
        void Text(StackPanel panel, string text, string id = null) { var b = new TextBlock { Text = text, TextWrapping = TextWrapping.Wrap, IsTextSelectionEnabled = true }; if (id != null) Id(b, id); panel.Children.Add(b); }
        /// <summary>
        /// Parses the wire amount with the invariant culture and shows two decimals in the UI
        /// culture, so "1500.5" is shown as 1500.50, with a culture-specific separator, followed by
        /// "MKD".
        /// </summary>
        string Amount(JObject fields) => decimal.Parse(fields.Value<string>("amount"), CultureInfo.InvariantCulture).ToString("0.00", AlmanacValues.Culture(_language)) + " MKD";
        string State(string s) => T(s switch { "draft" => "Нацрт", "approved" => "Одобрено", "superseded" => "Заменето", "withdrawn" => "Повлечено", _ => "Непознат статус" });
        /// <summary>
        /// Unknown units fall back to the same caption used for an unknown state.
        /// </summary>
        string Unit(string s) => T(s switch { "course" => "По курс", "month" => "Месечно", "session" => "По час", "package" => "Пакет часови", _ => "Непознат статус" });
        void Changed()
        {
            if (_loading) return;
            bool wasDirty = _dirty;
            _dirty = true;
            // For an existing item, the form counts as dirty only if its parsed fields differ from
            // the saved ones. If ReadFields throws on invalid input, _dirty stays true.
            if (!_creation && Item?["fields"] is JObject saved)
                try { _dirty = !CenterPricingContract.SameEditableFields(ReadFields(), saved); } catch { }
            // The confirmation survives only an edit that keeps a clean existing item clean. A new
            // draft, or any change into or out of a dirty state, unchecks it.
            if (_creation || wasDirty || _dirty) _confirm.IsChecked = false;
            Summary(); Enable();
        }
        void DefaultDates()
        {
            if (_loading || !_creation || _replacement || _preview is null || !long.TryParse(Tag(_program), out long id)) return;
            var program = ((JArray)_preview["programs"]).OfType<JObject>().SingleOrDefault(p => p.Value<long>("id") == id); if (program is null) return;
            // Single throws if the program's period is missing from the preview. Run then reports
            // this as an error.
            var period = ((JArray)_preview["periods"]).OfType<JObject>().Single(p => p.Value<long>("id") == program.Value<long>("periodId"));
            DateOnly start = DateOnly.ParseExact(_preview.Value<string>("businessDate"), "yyyy-MM-dd", CultureInfo.InvariantCulture);
            // The start is the business date, moved forward to the period start when the period
            // begins later.
            if (AlmanacValues.TryWireDate(period.Value<string>("startDate"), out DateOnly periodStart) && periodStart > start) start = periodStart;
            // Without a period end, the end is one month after the start. If the start lies past
            // the end, it is pulled back to the end, so From never exceeds Until.
            DateOnly end = AlmanacValues.TryWireDate(period.Value<string>("endDate"), out DateOnly periodEnd) ? periodEnd : start.AddMonths(1); if (start > end) start = end;
            _from.Date = AlmanacValues.ForPicker(start); _until.Date = AlmanacValues.ForPicker(end);
        }
        /// <summary>
        /// Editing needs a fresh preview, write rights and canPrepare. An existing item also needs
        /// canEdit. A new draft is allowed unless it is a replacement whose source is no longer
        /// approved.
        /// </summary>
        bool Editable => _fresh && _writeAllowed && (_preview?.Value<bool>("canPrepare") ?? false) && (!_creation ? _preview.Value<bool>("canEdit") : !_replacement || Item?.Value<string>("state") == "approved");
        JObject ReadFields()
        {
            if (_preview is null || !long.TryParse(Tag(_program), out long programId)) throw new AlmanacValueException();
            JObject program = ((JArray)_preview["programs"]).OfType<JObject>().SingleOrDefault(p => p.Value<long>("id") == programId) ?? throw new AlmanacValueException();
            JObject period = ((JArray)_preview["periods"]).OfType<JObject>().Single(p => p.Value<long>("id") == program.Value<long>("periodId"));
            string from = AlmanacValues.WireDate(_from.Date), until = AlmanacValues.WireDate(_until.Date);
            // Rejects a From date before the period start or an Until date after the period end. A
            // missing bound is not checked.
            if (!string.IsNullOrEmpty(period.Value<string>("startDate")) && string.CompareOrdinal(from, period.Value<string>("startDate")) < 0 || !string.IsNullOrEmpty(period.Value<string>("endDate")) && string.CompareOrdinal(until, period.Value<string>("endDate")) > 0) throw new AlmanacValueException();
            var parent = Parent;
            // A new version must keep the parent's program and code and must start strictly after
            // the parent's validFrom.
            if (parent is not null && (programId != parent["fields"].Value<long>("programId") || _code.Text.Trim().ToUpperInvariant() != parent["fields"].Value<string>("code") || string.CompareOrdinal(from, parent["fields"].Value<string>("validFrom")) <= 0)) throw new AlmanacValueException();
            bool free = Tag(_kind) == "free"; if (Tag(_kind) is not ("paid" or "free")) throw new AlmanacValueException();
            // The code is trimmed and upper-cased. packageUnits is 0 unless the unit is package,
            // and the amount is parsed together with the free flag.
            return CenterPricingContract.InputFields(new JObject { ["code"] = _code.Text.Trim().ToUpperInvariant(), ["name"] = _name.Text.Trim(), ["programId"] = programId, ["unit"] = Tag(_unit), ["packageUnits"] = Tag(_unit) == "package" ? CenterPricingContract.InputPackageUnits(_units.Text) : 0, ["currency"] = "MKD", ["free"] = free, ["amount"] = CenterPricingContract.InputAmount(_amount.Text, free), ["validFrom"] = from, ["validUntil"] = until });
        }
        void Enable()
        {
            // A pending write in the scope blocks every edit and command until Status resolves it.
            bool pending = WriteRecovery.PendingId(_scope) is not null; bool ready = !_busy && !_closed && !pending && Editable;
            // Fields are read only in form mode. Any validation failure leaves them null, which
            // disables Save and Approve.
            JObject fields = null; try { if (_mode == "form") fields = ReadFields(); } catch { }
            foreach (var box in new[] { _code, _name, _amount, _units }) box.IsReadOnly = !ready;
            // The code is fixed when there is a parent, the amount is fixed for free prices, and
            // the unit count is editable only for packages.
            _code.IsReadOnly = _code.IsReadOnly || Parent is not null; _amount.IsReadOnly = _amount.IsReadOnly || Tag(_kind) == "free"; _units.IsReadOnly = _units.IsReadOnly || Tag(_unit) != "package";
            _program.IsEnabled = ready && Parent is null; _unit.IsEnabled = ready; _kind.IsEnabled = ready; _from.IsEnabled = ready; _until.IsEnabled = ready;
            bool reasoned = !string.IsNullOrWhiteSpace(_reason.Text);
            _reason.IsReadOnly = _busy; _confirm.IsEnabled = !_busy && !pending && _fresh && _writeAllowed;
            // Saving needs editable state, valid fields and a non-blank reason. Unlike approve and
            // withdraw, it does not need the confirmation.
            _save.IsEnabled = ready && fields is not null && reasoned;
            bool confirmed = _confirm.IsChecked == true && reasoned;
            // Approval needs a saved, clean existing item, canApproveItem, valid fields whose
            // validFrom is not before the business date, and a confirmed reason.
            _approve.IsEnabled = !_busy && !pending && _fresh && !_creation && !_dirty && _writeAllowed && (_preview?.Value<bool>("canApproveItem") ?? false) && fields is not null && string.CompareOrdinal(fields.Value<string>("validFrom"), _preview.Value<string>("businessDate")) >= 0 && confirmed;
            _withdraw.IsEnabled = !_busy && !pending && _fresh && !_creation && !_dirty && _writeAllowed && (_preview?.Value<bool>("canWithdraw") ?? false) && confirmed;
            // History needs a loaded item id. New drafts and list mode have _currentId 0.
            _history.IsEnabled = !_busy && !_creation && _currentId > 0;
            _create.IsEnabled = !_busy && !pending && _writeAllowed && (_preview?.Value<bool>("canPrepare") ?? false); _refresh.IsEnabled = !_busy; _back.IsEnabled = !_busy; _filter.IsEnabled = !_busy && _mode == "list";
            _status.Visibility = pending ? Visibility.Visible : Visibility.Collapsed; _status.IsEnabled = !_busy && pending;
        }
        async Task Run(Func<Task> work)
        {
            if (_busy || _closed) return;
            _busy = true; _error.IsOpen = false; Enable();
            try { await work(); }
            catch (Exception ex) { _fresh = false; DiagnosticPrivacy.Record(DiagnosticPrivacy.Event.EditorFailure, ex); _error.Message = PortalErrorLocalization.Message(ex, _language); _error.Severity = InfoBarSeverity.Error; _error.IsOpen = true; }
            finally { _busy = false; Enable(); }
        }
        /// <summary>
        /// Loads the full list before showing the dialog. Invalidate runs however the dialog
        /// closes.
        /// </summary>
        internal async Task ShowAsync()
        {
            await Run(() => List("all"));
            try { await _dialog.ShowAsync(); } finally { Invalidate(); }
        }
        /// <summary>
        /// After this call every action returns early, and each awaited load checks _closed before
        /// touching the UI.
        /// </summary>
        internal void Invalidate() { _closed = true; _service.Invalidate(); _preview = null; }
        /// <summary>
        /// Holds the opened item id, or the replacement source id. It is 0 in list mode and for a
        /// new draft.
        /// </summary>
        long _currentId;
        async Task List(string state, long before = 0)
        {
            // The page is fetched first, and all state is reset only if the dialog is still open.
            var result = await _service.PageAsync(state, before); if (_closed) return; _preview = result; _fresh = true; _mode = "list"; _state = state; _currentId = 0; _creation = false; _replacement = false; _dirty = false;
            _form.Visibility = Visibility.Collapsed; _rows.Visibility = Visibility.Visible; _rows.Children.Clear(); _refresh.Content = T("Освежи"); _back.Visibility = Visibility.Collapsed;
            // Single throws if the state is not one of the filter options. Setting the selection
            // under _loading avoids a recursive reload.
            _loading = true; try { _filter.SelectedItem = _filter.Items.OfType<ComboBoxItem>().Single(i => i.Tag?.ToString() == state); } finally { _loading = false; }
            // Each row shows name and code; amount, price type, unit and package hours; validity,
            // state and revision; and an open button. The row gets a button for a new version only
            // when it is approved and writes are allowed.
            foreach (var row in ((JArray)result["items"]).OfType<JObject>()) { var fields = (JObject)row["fields"]; var item = new StackPanel { Spacing = 6 }; Text(item, fields.Value<string>("name") + " · " + fields.Value<string>("code"), "PriceRow-" + row.Value<long>("id")); Text(item, Amount(fields) + " · " + T(fields.Value<bool>("free") ? "Бесплатно" : "Платено") + " · " + Unit(fields.Value<string>("unit")) + (fields.Value<string>("unit") == "package" ? " · " + fields.Value<int>("packageUnits") + " " + T("часови") : "")); Text(item, fields.Value<string>("validFrom") + " – " + fields.Value<string>("validUntil") + " · " + State(row.Value<string>("state")) + " · " + T("Ревизија") + " " + row.Value<int>("revision")); var open = new Button(); WireButton(open, "Прегледај ценовник", "PriceOpen-" + row.Value<long>("id"), () => Open(row.Value<long>("id"))); item.Children.Add(open); if (_writeAllowed && result.Value<bool>("canPrepare") && row.Value<string>("state") == "approved") { var revise = new Button(); WireButton(revise, "Нова верзија на цена", "PriceRevise-" + row.Value<long>("id"), () => New(row.Value<long>("id"))); item.Children.Add(revise); } _rows.Children.Add(new Border { Child = item, Padding = new Thickness(12) }); }
            // Paging continues from the server's nextBeforeId cursor with the same state filter.
            if (((JArray)result["items"]).Count == 0) Text(_rows, T("Нема ценовници за избраната состојба.")); if (result.Value<bool>("hasMore")) { var more = new Button(); WireButton(more, "Следна", "PriceNext", () => List(state, result.Value<long>("nextBeforeId"))); _rows.Children.Add(more); }
            // The count covers only the loaded page, not the earlier pages.
            Text(_rows, T("Вчитани ценовници") + ": " + ((JArray)result["items"]).Count, "PriceListLoaded");
        }
        async Task Open(long id)
        {
            // Editing an existing item, so creation and replacement flags are cleared before Apply
            // fills the form.
            var show = await _service.GetAsync(id); if (_closed) return; _preview = show; _creation = false; _replacement = false; _currentId = id; Apply();
        }
        async Task New(long source = 0)
        {
            // A new price needs only the option lists. A new version loads the source item, which
            // must be approved.
            JObject result = source == 0 ? await _service.OptionsAsync() : await _service.GetAsync(source);
            if (_closed) return;
            if (source > 0 && result["item"].Value<string>("state") != "approved") throw new AlmanacValueException();
            _preview = result; _creation = true; _replacement = source > 0; _currentId = source; Apply();
        }
        /// <summary>
        /// Switches to form mode and fills every control from the preview under _loading, so the
        /// change handlers stay silent.
        /// </summary>
        void Apply()
        {
            _fresh = true; _mode = "form"; _rows.Visibility = Visibility.Collapsed; _form.Visibility = Visibility.Visible; _back.Visibility = Visibility.Visible; _refresh.Content = T("Освежи и отфрли измени");
            _loading = true; try
            {
                var fields = Item?["fields"] as JObject;
                _code.Text = fields?.Value<string>("code") ?? ""; _name.Text = fields?.Value<string>("name") ?? "";
                // Programs are listed by name, or by "#id" when the name is blank, plus the year.
                // The tag is the invariant id text that Tag reads back.
                _program.Items.Clear(); foreach (var p in ((JArray)_preview["programs"]).OfType<JObject>()) _program.Items.Add(new ComboBoxItem { Tag = p.Value<long>("id").ToString(CultureInfo.InvariantCulture), Content = (p.Value<string>("name") is { Length: > 0 } name ? name : "#" + p.Value<long>("id")) + " · " + p.Value<string>("year") });
                // For a new draft there are no fields, so no program is selected and ReadFields
                // fails until the user picks one.
                _program.SelectedItem = _program.Items.OfType<ComboBoxItem>().FirstOrDefault(p => p.Tag?.ToString() == fields?.Value<long>("programId").ToString(CultureInfo.InvariantCulture));
                // New drafts default to per-session pricing and paid.
                _unit.SelectedItem = _unit.Items.OfType<ComboBoxItem>().Single(p => p.Tag?.ToString() == (fields?.Value<string>("unit") ?? "session"));
                _kind.SelectedItem = _kind.Items.OfType<ComboBoxItem>().Single(p => p.Tag?.ToString() == (fields?.Value<bool>("free") ?? false ? "free" : "paid"));
                _amount.Text = fields is null ? "" : decimal.Parse(fields.Value<string>("amount"), CultureInfo.InvariantCulture).ToString("0.00", AlmanacValues.Culture(_language));
                _units.Text = fields?.Value<string>("unit") == "package" ? fields.Value<int>("packageUnits").ToString(CultureInfo.InvariantCulture) : "";
                // Missing dates default to today through one month from today.
                _from.Date = AlmanacValues.PickerDate(fields?.Value<string>("validFrom")) ?? AlmanacValues.TodayForPicker; _until.Date = AlmanacValues.PickerDate(fields?.Value<string>("validUntil")) ?? AlmanacValues.ForPicker(AlmanacValues.Today.AddMonths(1));
                // A new version starts the day after the parent's validFrom, or on the business
                // date if that is later, which meets ReadFields' strictly-later rule.
                if (_replacement && fields is not null) { var start = DateOnly.ParseExact(fields.Value<string>("validFrom"), "yyyy-MM-dd", CultureInfo.InvariantCulture).AddDays(1); var current = DateOnly.ParseExact(_preview.Value<string>("businessDate"), "yyyy-MM-dd", CultureInfo.InvariantCulture); _from.Date = AlmanacValues.ForPicker(start > current ? start : current); }
                // A loaded form starts with no reason, no confirmation and no dirty state.
                _reason.Text = ""; _confirm.IsChecked = false; _dirty = false; Summary();
            }
            finally { _loading = false; }
        }
        void Summary()
        {
            _summary.Children.Clear();
            if (_creation) Text(_summary, T(_replacement ? "Нов нацрт од одобрена цена" : "Нов ценовник"), "PriceNewState");
            else if (Item is { } item) Text(_summary, "#" + item.Value<long>("id") + " · " + State(item.Value<string>("state")) + " · " + T("Ревизија") + " " + item.Value<int>("revision"), "PriceItemState");
            if (_dirty && !_creation) Text(_summary, T("Зачувајте го нацртот пред одобрување."));
            if (_preview is not null && long.TryParse(Tag(_program), out long programId))
            { var program = ((JArray)_preview["programs"]).OfType<JObject>().SingleOrDefault(p => p.Value<long>("id") == programId); var period = program is null ? null : ((JArray)_preview["periods"]).OfType<JObject>().Single(p => p.Value<long>("id") == program.Value<long>("periodId")); if (period is not null) Text(_summary, T("Важност на периодот") + ": " + period.Value<string>("startDate") + " – " + period.Value<string>("endDate")); }
            var parent = Parent; if (parent is not null) { var fields = (JObject)parent["fields"]; Text(_summary, T("Претходна цена") + ": #" + parent.Value<long>("id") + " · " + Amount(fields) + " · " + fields.Value<string>("validFrom") + " – " + fields.Value<string>("validUntil"));
                // The parent ends the day before the new From date, capped at its own end. A
                // parent covering days 1–30 and a new From of day 10 gives day 9. A new From of
                // day 40 leaves day 30.
                if (AlmanacValues.TryWireDate(AlmanacValues.WireDate(_from.Date), out DateOnly replacementFrom) && AlmanacValues.TryWireDate(fields.Value<string>("validFrom"), out DateOnly old) && replacementFrom > old) { var cutoff = replacementFrom.AddDays(-1); var oldEnd = DateOnly.ParseExact(fields.Value<string>("validUntil"), "yyyy-MM-dd", CultureInfo.InvariantCulture); Text(_summary, T("По одобрување, претходната важност завршува на") + " " + AlmanacValues.WireDate(cutoff < oldEnd ? cutoff : oldEnd), "PriceParentCutoff"); } Text(_summary, T("Претходната цена се менува само по одобрување на новата верзија. Постојните документи не се препресметуваат.")); }
        }
        /// <summary>
        /// In form mode this reloads from the server, which discards unsaved edits.
        /// </summary>
        Task Refresh() => _mode == "list" ? List(_state) : _creation ? New(_replacement ? _currentId : 0) : Open(_currentId);
        async Task Save(string command)
        {
            // Repeats the enabling rules at execution time, because the button state may be stale
            // by the time the click runs.
            if (_preview is null || !_fresh || !_writeAllowed || WriteRecovery.PendingId(_scope) is not null || string.IsNullOrWhiteSpace(_reason.Text)) throw new AlmanacValueException();
            // Approve and withdraw act only on a saved, unchanged, confirmed existing item.
            if (command is "approve" or "withdraw" && (_dirty || _confirm.IsChecked != true || _creation)) throw new AlmanacValueException();
            if (command == "approve" && !_preview.Value<bool>("canApproveItem") || command == "withdraw" && !_preview.Value<bool>("canWithdraw") || command is "create" or "update" && !Editable) throw new DesktopAccessException();
            // Only create and update send fields. Approve and withdraw send the command and the
            // reason.
            JObject fields = command is "create" or "update" ? ReadFields() : null; var result = await _service.SaveAsync(_preview, command, fields, _reason.Text.Trim(), _replacement); if (_closed) return;
            // Reopening replaces the form and summary, so the committed event line is added
            // afterwards.
            await Open(result["item"].Value<long>("id")); Text(_summary, T("Ценовникот е зачуван") + " · #" + result.Value<long>("eventId"), "PriceCommitted-" + result.Value<long>("eventId"));
        }
        async Task History(long before = 0)
        {
            // History reuses the row panel but leaves _mode as "form", so Refresh and Back still
            // behave as in form mode.
            var result = await _service.HistoryAsync(_currentId, before); if (_closed) return; _rows.Children.Clear(); _rows.Visibility = Visibility.Visible; _form.Visibility = Visibility.Collapsed;
            foreach (var row in ((JArray)result["items"]).OfType<JObject>()) { var snapshot = (JObject)row["snapshot"]; var fields = (JObject)snapshot["fields"]; Text(_rows, "#" + row.Value<long>("id") + " · " + State(snapshot.Value<string>("state")) + " · " + T("Ревизија") + " " + snapshot.Value<int>("revision") + " · " + row.Value<string>("createdAtUtc"), "PriceHistoryEvent-" + row.Value<long>("id")); Text(_rows, Amount(fields) + " · " + Unit(fields.Value<string>("unit")) + " · " + fields.Value<string>("validFrom") + " – " + fields.Value<string>("validUntil")); Text(_rows, T("Причина") + ": " + row.Value<string>("reason")); }
            // History pages with the nextBeforeId cursor in the same way as the list.
            if (result.Value<bool>("hasMore")) { var more = new Button(); WireButton(more, "Следна", "PriceHistoryNext", () => History(result.Value<long>("nextBeforeId"))); _rows.Children.Add(more); }
        }
        async Task Status()
        {
            string id = WriteRecovery.PendingId(_scope);
            if (id is null) return;
            var show = await _service.StatusAsync(id);
            if (_closed) return;
            // Success is shown only when the server reports "completed" and the scope no longer
            // holds a pending id. Then the receipt's item is opened.
            if (show.Value<string>("status") == "completed" && WriteRecovery.PendingId(_scope) is null) { await Open(show["receipt"]["item"].Value<long>("id")); Text(_summary, T("Ценовникот е зачуван"), "PriceRecovered"); }
            else { _fresh = false; _error.Message = T("Исходот е неизвесен. Не испраќај ново барање."); _error.Severity = InfoBarSeverity.Warning; _error.IsOpen = true; }
        }
    }
}
