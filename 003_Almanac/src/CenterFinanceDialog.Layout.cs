/*
 * Builds the finance dialog's controls and wires their events. The constructor decides which
 * registers and tools appear from the caller's flags and the school role. It fills the register
 * picker and adds top-level buttons to `_body` and command buttons to `_form`, then hosts
 * everything in a scrolling `ContentDialog`. `Field`, `Choice` and `DateField` create inputs,
 * register them in `_fields` under a key and send their change events to `Changed`, while `Value`
 * and `Number` read them back by that key. `Changed` and `Clean` compare `ReadFields` against
 * `_baseline`, and a real edit bumps `_editEpoch` and drops staged preview state and the
 * confirmation tick.
 */
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Automation;
using Microsoft.UI.Xaml.Controls;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using TranslateX;
using Windows.Storage;
using Windows.Storage.Pickers;
using WinRT.Interop;

namespace Almanac
{
    internal sealed partial class CenterFinanceDialog
    {
        /// <summary>
        /// Both buttons are wired in the constructor to open `BankCommandForm`, one with "match"
        /// and one with "unmatch".
        /// </summary>
        private readonly Button
            _match = new Button(),
            _unmatch = new Button();

        /// <summary>
        /// Starts as an empty array rather than null, so it holds zero rows until it is replaced.
        /// </summary>
        private JArray _bankRows = new JArray();

        private string _bankHash = "";

        /// <summary>
        /// Vertical host with 5-pixel spacing; the constructor never adds it to any panel.
        /// </summary>
        private readonly StackPanel _bankRowsHost = new StackPanel { Spacing = 5 };
        /// <summary>
        /// A `SortedSet` keeps usage ids unique and in ascending order; adding an id already
        /// present has no effect.
        /// </summary>
        private readonly SortedSet<long> _usageIds =
            new SortedSet<long>();

        /// <summary>
        /// `_body` becomes the `ScrollViewer` content and holds the error bar, register picker, top
        /// buttons, `_rows` and `_form`. `_form` in turn holds `_summary`, `_fieldsHost`, the
        /// reason box, the confirm box and the form buttons. `_partsHost` and `_chargesHost` are
        /// not placed here.
        /// </summary>
        private readonly StackPanel
            _body = new StackPanel
            {
                Spacing = 12,
                MinWidth = 520
            },
            _rows = new StackPanel { Spacing = 10 },
            _form = new StackPanel { Spacing = 10 },
            _summary = new StackPanel { Spacing = 6 },
            _fieldsHost = new StackPanel { Spacing = 10 },
            _partsHost = new StackPanel { Spacing = 6 },
            _chargesHost = new StackPanel { Spacing = 6 };

        /// <summary>
        /// Not closable by the user; it is the first child of `_body`, so it sits above every other
        /// control.
        /// </summary>
        private readonly InfoBar _error = new InfoBar { IsClosable = false };

        private readonly ComboBox _kind = new ComboBox();

        /// <summary>
        /// Free-text reason of up to 1000 characters, with line breaks allowed. Editing it clears
        /// the confirmation tick outside of loading.
        /// </summary>
        private readonly TextBox _reason = new TextBox
        {
            MaxLength = 1000,
            AcceptsReturn = true,
            TextWrapping = TextWrapping.Wrap
        };

        /// <summary>
        /// Review confirmation; both its `Checked` and `Unchecked` events call `Enable`.
        /// </summary>
        private readonly CheckBox _confirm = new CheckBox();

        /// <summary>
        /// Maps a field key to its input control. `Dictionary.Add` throws on a repeated key, so
        /// each key can be registered only once until the dictionary is cleared.
        /// </summary>
        private readonly Dictionary<string, Control> _fields =
            new Dictionary<string, Control>();

        private readonly List<Part> _parts = new List<Part>();

        /// <summary>
        /// Sorted and duplicate-free set of charge ids.
        /// </summary>
        private readonly SortedSet<long> _invoiceCharges =
            new SortedSet<long>();

        private readonly Button
            _new = new Button(),
            _refresh = new Button(),
            _back = new Button(),
            _previewButton = new Button(),
            _save = new Button(),
            _issue = new Button(),
            _withdraw = new Button(),
            _allocate = new Button(),
            _reverse = new Button(),
            _refund = new Button(),
            _history = new Button(),
            _status = new Button(),
            _print = new Button();

        /// <summary>
        /// Initial state: the "charge" register, the "create" command and "list" mode.
        /// </summary>
        private string _entity = "charge", _command = "create", _mode = "list";
        private string _businessDay = "";
        /// <summary>
        /// A `HashSet` gives uniqueness without ordering, unlike the `SortedSet` fields.
        /// </summary>
        private readonly HashSet<long> _allocationIds =
            new HashSet<long>();

        private readonly Button _export = new Button();

        /// <summary>
        /// Starts collapsed, so it takes no layout space until its `Visibility` is changed.
        /// </summary>
        private readonly StackPanel _discard = new StackPanel
        {
            Spacing = 6,
            Visibility = Visibility.Collapsed
        };

        private readonly Button _recover = new Button();

        private readonly Button
            _managementReport = new Button(),
            _managementExport = new Button(),
            _managementPrint = new Button();

        private readonly StackPanel _managementRows = new StackPanel { Spacing = 10 };

        /// <summary>
        /// Staff accrual ids, kept sorted and unique.
        /// </summary>
        private readonly SortedSet<long> _staffAccrualIds =
            new SortedSet<long>();
        /// <summary>
        /// Unordered, unique set of staff selections.
        /// </summary>
        private readonly HashSet<long> _staffChoices =
            new HashSet<long>();

        /// <summary>
        /// The optional flags all default to false, so a caller passing only the first four
        /// arguments gets just the registers that no flag gates.
        /// </summary>
        internal CenterFinanceDialog(
            SchoolModuleNavigation n,
            LanguageX language,
            XamlRoot root,
            ElementTheme theme,
            bool bankAvailable = false,
            bool exportAvailable = false,
            bool creditAvailable = false,
            bool refundCorrectionAvailable = false,
            bool packageClosureAvailable = false,
            bool contractClosureAvailable = false,
            bool staffFinanceAvailable = false,
            bool reportsAvailable = false,
            bool locationsAvailable = false)
        {
            // Location tools are offered only to the Owner and Direktor roles, even when the
            // caller passes locationsAvailable as true; every other role gets false here and a
            // null location service.
            _locationsAvailable = locationsAvailable
                && (n.School.Role == global::root.User_Role.Owner
                 || n.School.Role == global::root.User_Role.Direktor);

            // The location service exists only when the role gate above passed; otherwise it stays
            // null, so any use of it depends on `_locationsAvailable`.
            _locationService = _locationsAvailable
                ? new CenterFinanceLocationService(
                    n.User,
                    n.School)
                : null;

            _reportsAvailable = reportsAvailable;

            // Same role gate as locations: staff finance stays off for every role except Owner and
            // Direktor, whatever the flag says.
            _staffFinanceAvailable = staffFinanceAvailable
                && (n.School.Role == global::root.User_Role.Owner
                 || n.School.Role == global::root.User_Role.Direktor);

            _contractClosureAvailable = contractClosureAvailable;
            _packageClosureAvailable = packageClosureAvailable;
            _refundCorrectionAvailable = refundCorrectionAvailable;

            _creditAvailable = creditAvailable;
            _bankAvailable = bankAvailable;
            _exportAvailable = exportAvailable;

            _navigation = n;

            _language = language;

            _service =
                new CenterFinanceService(
                    n.User,
                    n.School);

            // Write permission comes from the school role for the "financial" category, checked
            // once at construction.
            _writeAllowed =
                SensitiveDataAccess.Allows(
                    n.School.Role,
                    "financial",
                    SensitiveDataAccess.Operation.Write);

            // Recovery scope key built from the username, a fixed module name, the company id and
            // the action "center_finance_status".
            _scope =
                WriteRecovery.Scope(
                    n.User.Username,
                    "almanac.kindergarten",
                    new JObject
                    {
                        ["companyGuid"] =
                            n.School.Company_ID,
                        ["action"] =
                            "center_finance_status"
                    });

            // Added first so errors appear at the top of the scrolled content.
            _body.Children.Add(_error);

            Text(
                _body,
                T(
                    "Издавање, книжење и исправки бараат " +
                    "изречен преглед. Евидентирана уплата " +
                    "или поврат не иницира банкарски трансфер."));

            _kind.Header = T("Финансиски регистар");

            // Each optional register is kept only when its flag is true, and staff registers,
            // found by `StaffEntity`, only when `_staffFinanceAvailable` is true. For example,
            // with `bankAvailable` false, "bank_statement" is dropped while "charge" stays.
            foreach (string value in
                CenterFinanceContract.Entities
                    .Where(value =>
                        (value != "bank_statement"
                         || _bankAvailable)
                     && (value != "credit_note"
                         || _creditAvailable)
                     && (value != "refund_correction"
                         || _refundCorrectionAvailable)
                     && (value != "package_closure"
                         || _packageClosureAvailable)
                     && (value != "contract_closure"
                         || _contractClosureAvailable)
                     && (!CenterFinanceContract.StaffEntity(
                            value)
                         || _staffFinanceAvailable)))
            {
                // `Tag` carries the raw register key and `Content` its translated title;
                // `Tag(_kind)` reads the key back later.
                _kind.Items.Add(new
                    ComboBoxItem
                {
                    Tag = value,
                    Content = Title(value)
                });
            }

            // Selecting the first register happens before the `SelectionChanged` handler below is
            // attached, so this initial choice does not start a load.
            _kind.SelectedIndex = 0;
            Id(_kind, "FinanceKind");
            _body.Children.Add(_kind);
            // User changes are ignored while `_loading` or `_busy` is set; otherwise the selected
            // register is listed from 0 through `Run`.
            _kind.SelectionChanged += async (_, _) =>
            {
                if (!_loading && !_busy)
                {
                    await Run(() => List(Tag(_kind), 0));
                }
            };

            AddManagementReportControls();
            AddDiscardControls();

            // `Button` appends to `_body`, so the order of these calls is the on-screen order of
            // the top buttons.
            Button(
                _new,
                "Нов финансиски нацрт",
                "FinanceNew",
                () => Navigate(New));

            Button(
                _refresh,
                "Освежи и отфрли измени",
                "FinanceRefresh",
                Refresh);

            // The lambda reads `_entity` at click time, so Back returns to whichever register is
            // current then.
            Button(
                _back,
                "Назад кон финансиски записи",
                "FinanceBack",
                () => Navigate(() => List(_entity, 0)));

            Button(
                _status,
                "Провери статус",
                "FinanceStatus",
                Status);
            Button(
                _export,
                "Извези финансиски дневник",
                "FinanceExport",
                () => Navigate(ExportJournal));
            // Rows and the form follow the top buttons, in that order.
            _body.Children.Add(_rows);
            _body.Children.Add(_form);

            _form.Children.Add(_summary);
            _form.Children.Add(_fieldsHost);

            _reason.Header = T("Причина");
            Id(_reason, "FinanceReason");
            _form.Children.Add(_reason);

            _confirm.Content =
                T(
                    "Ја прегледав пресметката, изворите " +
                    "и финансиските последици");

            Id(_confirm, "FinanceConfirm");
            _form.Children.Add(_confirm);

            // Ticking or unticking only re-evaluates `Enable`; it does not touch the fields or
            // `_editEpoch`.
            _confirm.Checked +=
                (_, _) => Enable();

            _confirm.Unchecked +=
                (_, _) => Enable();

            // The confirmation must be ticked again after any reason edit, except while `_loading`
            // fills the box. `Enable` runs in both cases.
            _reason.TextChanged += (_, _) =>
            {
                if (!_loading)
                {
                    _confirm.IsChecked = false;
                }

                Enable();
            };

            // `FormButton` appends to `_form` after the reason and confirm boxes, so these buttons
            // follow them in this order.
            FormButton(
                _previewButton,
                "Прегледај пресметка",
                "FinancePreview",
                Preview);

            FormButton(
                _save,
                "Зачувај финансиски нацрт",
                "FinanceSave",
                Save);

            // `_entity` is read at click time. The registers tax_profile, concession, staff_rate,
            // billing_policy, bank_statement, package and usage send "approve", and every other
            // register sends "issue". For example, "package" gives "approve" and "invoice" gives
            // "issue".
            FormButton(
                _issue,
                "Издај / евидентирај",
                "FinanceIssue",
                () => Direct(
                    _entity == "tax_profile"
                    || _entity == "concession"
                    || _entity == "staff_rate"
                    || _entity == "billing_policy"
                    || _entity == "bank_statement"
                    || _entity == "package"
                    || _entity == "usage"
                        ? "approve"
                        : "issue"));

            FormButton(
                _withdraw,
                "Повлечи / поништи со историја",
                "FinanceWithdraw",
                () => Direct("withdraw"));

            // Allocate, reverse, refund and recover go through `Navigate` to `CommandForm` with
            // their command name, rather than calling `Direct`.
            FormButton(
                _allocate,
                "Распредели уплата",
                "FinanceAllocate",
                () => Navigate(() =>
                    CommandForm("allocate")));

            FormButton(
                _reverse,
                "Сторнирај распределба",
                "FinanceReverse",
                () => Navigate(() =>
                    CommandForm("reverse")));

            FormButton(
                _refund,
                "Евидентирај одобрен поврат",
                "FinanceRefund",
                () => Navigate(() =>
                    CommandForm("refund")));

            FormButton(
                _match,
                "Поврзи банкарски ред",
                "FinanceBankMatch",
                () => Navigate(() =>
                    BankCommandForm("match")));

            FormButton(
                _unmatch,
                "Сторнирај банкарско поврзување",
                "FinanceBankUnmatch",
                () => Navigate(() =>
                    BankCommandForm("unmatch")));

            FormButton(
                _recover,
                "Евидентирај реално вратени средства",
                "FinanceRecoverRefund",
                () => Navigate(() =>
                    CommandForm("recover_refund")));

            FormButton(
                _history,
                "Финансиска историја",
                "FinanceHistory",
                () => Navigate(() => History(0)));

            FormButton(
                _print,
                "Печати фактура",
                "FinancePrint",
                Print);

            // The dialog content scrolls once it exceeds 680 pixels, and the only built-in button
            // is Close.
            _dialog = new ContentDialog
            {
                Title =
                    T(
                        "Задолжувања, фактури и уплати"),

                XamlRoot = root,
                RequestedTheme = theme,

                Content =
                    new ScrollViewer
                    {
                        Content = _body,
                        MaxHeight = 680
                    },

                CloseButtonText =
                    T("Затвори")
            };

            // Every close attempt is passed to `Closing` with its event arguments.
            _dialog.Closing += (_, args) =>
                Closing(args);
        }

        /// <summary>
        /// Sets the UI Automation id; the controls built in this file get ids beginning with
        /// "Finance".
        /// </summary>
        private static void Id(
            DependencyObject control,
            string id)
        {
            AutomationProperties.SetAutomationId(
                control,
                id);
        }

        /// <summary>
        /// Translated heading for a register key; any key not listed, such as the refund register,
        /// falls through to the default title.
        /// </summary>
        private string Title(string kind) =>
            T(
                kind switch
                {
                    "charge"      => "Задолжувања",
                    "payment"     => "Уплати",
                    "invoice"     => "Фактури",
                    "tax_profile" => "Издавач и даночна поставеност",
                    "concession"  => "Попусти, стипендии и ослободувања",
                    "billing_policy" =>
                        "Правила за наплатливост",
                    "package" =>
                        "Права на пакет",
                    "usage" =>
                        "Наплатливост и потрошувачка",
                    "bank_statement" =>
                        "Банкарски изводи и усогласување",
                    "credit_note" =>
                        "Кредитни документи",
                    "refund_correction" =>
                        "Исправки на погрешен поврат",
                    "package_closure" =>
                        "Затворање пакети",
                    "contract_closure" =>
                        "Финансиско затворање договори",
                    "staff_rate" =>
                        "Договорни наставнички модели",
                    "staff_accrual" =>
                        "Наставнички пресметки",
                    "staff_payout" =>
                        "Наставнички исплати",
                    _             => "Поврати"
                });

        /// <summary>
        /// Translated label for a command name; an unlisted name gets the same "unknown status"
        /// text that `State` uses.
        /// </summary>
        private string CommandTitle(string command) =>
            T(
                command switch
                {
                    "create"   => "Нов нацрт",
                    "update"   => "Изменет нацрт",
                    "issue"    => "Издавање / евиденција",
                    "approve"  => "Одобрување",
                    "withdraw" => "Повлекување / поништување",
                    "allocate" => "Распределба",
                    "reverse"  => "Сторнирање распределба",
                    "refund"   => "Одобрен поврат",
                    "match"    => "Банкарско поврзување",
                    "unmatch"  => "Сторнирање банкарско поврзување",
                    "credit" => "Кредитирање на извор",
                    "credit_reverse" => "Поништување кредитирање на извор",
                    "refund_correct" => "Исправен погрешен поврат",
                    "refund_restore" => "Вратен првичен запис на поврат",
                    "recover_refund" => "Реален прием од поврат",
                    "recovery_void" => "Поништен прием од поврат",
                    "package_close" =>
                        "Затворено користење на пакет",
                    "package_reopen" =>
                        "Повторно отворено користење на пакет",
                    "contract_close" =>
                        "Финансиски затворен договор",
                    "contract_reopen" =>
                        "Повторно отворен финансиски договор",
                    "staff_pay" =>
                        "Евидентирана наставничка исплата",
                    "staff_pay_reverse" =>
                        "Поништена наставничка исплата",
                    _          => "Непознат статус"
                });

        /// <summary>
        /// Translated label for a record state; unlisted states fall back to "unknown status".
        /// </summary>
        private string State(string state) =>
            T(
                state switch
                {
                    "draft"     => "Нацрт",
                    "issued"    => "Издадено",
                    "posted"    => "Евидентирано",
                    "approved"  => "Одобрено",
                    "withdrawn" => "Повлечено",
                    "cancelled" => "Поништено",
                    "voided"    => "Сторнирано",
                    _           => "Непознат статус"
                });

        /// <summary>
        /// Adds wrapping, selectable text; the automation id is set only when `id` is supplied.
        /// </summary>
        private void Text(
            StackPanel host,
            string text,
            string id = null)
        {
            TextBlock value =
                new TextBlock
                {
                    Text = text,
                    TextWrapping = TextWrapping.Wrap,
                    IsTextSelectionEnabled = true
                };

            if (id != null)
            {
                Id(value, id);
            }

            host.Children.Add(value);
        }

        /// <summary>
        /// Shared setup for both button kinds: a translated label, an automation id, and a click
        /// handler that awaits `action` through `Run`.
        /// </summary>
        private void Wire(
            Button button,
            string text,
            string id,
            Func<Task> action)
        {
            button.Content = T(text);
            Id(button, id);

            button.Click += async (_, _) =>
                await Run(action);
        }

        /// <summary>
        /// Button placed in `_body`.
        /// </summary>
        private void Button(
            Button button,
            string text,
            string id,
            Func<Task> action)
        {
            Wire(button, text, id, action);
            _body.Children.Add(button);
        }

        /// <summary>
        /// Button placed in `_form`.
        /// </summary>
        private void FormButton(
            Button button,
            string text,
            string id,
            Func<Task> action)
        {
            Wire(button, text, id, action);
            _form.Children.Add(button);
        }

        /// <summary>
        /// Text input with a default limit of 250 characters. Every text change calls `Changed`,
        /// and the control is returned so callers can adjust it.
        /// </summary>
        private TextBox Field(
            string key,
            string label,
            int max = 250,
            string value = "")
        {
            TextBox field =
                new TextBox
                {
                    Header = T(label),
                    MaxLength = max,
                    Text = value
                };

            Id(
                field,
                "FinanceField-" + key);

            _fields.Add(key, field);
            _fieldsHost.Children.Add(field);

            field.TextChanged += (_, _) =>
                Changed();

            return field;
        }

        /// <summary>
        /// Combo box built from (value, text) pairs. Each item's `Tag` holds the value and its
        /// `Content` holds the displayed text.
        /// </summary>
        private ComboBox Choice(
            string key,
            string label,
            IEnumerable<(string Value, string Text)> values,
            string selected = "")
        {
            ComboBox box =
                new ComboBox
                {
                    Header = T(label)
                };

            foreach ((string value, string text) in values)
            {
                box.Items.Add(new ComboBoxItem
                {
                    Tag = value,
                    Content = text
                });
            }

            // Preselects the item whose `Tag` text equals `selected`; with an empty `selected` and
            // no item tagged empty, nothing is selected.
            box.SelectedItem =
                box.Items
                   .OfType<ComboBoxItem>()
                   .FirstOrDefault(x =>
                       x.Tag?.ToString()
                       == selected);

            // A previous value missing from the list is kept, not lost. For example, `selected`
            // "42` with no match adds an item tagged "42" with the unavailable label plus " #42",
            // and `Value` then still returns "42".
            if (box.SelectedItem == null
                && selected.Length > 0)
            {
                ComboBoxItem unavailable =
                    new ComboBoxItem
                    {
                        Tag = selected,
                        Content =
                            T(
                                "Недостапен претходен избор")
                            + " #" + selected
                    };

                box.Items.Add(unavailable);
                box.SelectedItem = unavailable;
            }

            Id(
                box,
                "FinanceField-" + key);

            _fields.Add(key, box);
            _fieldsHost.Children.Add(box);

            box.SelectionChanged += (_, _) =>
                Changed();

            return box;
        }

        /// <summary>
        /// Date input whose starting date is `value` when `PickerDate` accepts it. Otherwise it
        /// uses the "businessDate" from `_options`, or `_businessDay` when `_options` is null or
        /// lacks that entry.
        /// </summary>
        private CalendarDatePicker DateField(
            string key,
            string label,
            string value = null)
        {
            CalendarDatePicker
                field =
                    new CalendarDatePicker
                    {
                        Header = T(label),

                        Date =
                            AlmanacValues.PickerDate(value) ??
                            AlmanacValues.PickerDate(
                                _options
                                    ?.Value<string>(
                                        "businessDate")
                                ?? _businessDay)
                    };

            // Applies the current language to the picker before it is registered and shown.
            ValueControls.Apply(
                field,
                _language);

            Id(
                field,
                "FinanceField-" + key);

            _fields.Add(
                key,
                field);

            _fieldsHost.Children.Add(
                field);

            field.DateChanged += (_, _) =>
                Changed();

            return field;
        }

        /// <summary>
        /// Reads a registered field by key: trimmed text for a `TextBox`, the selected `Tag` for a
        /// `ComboBox`, and the wire form of the date for a picker. Any other control type throws
        /// `AlmanacValueException`, and an unregistered key throws `KeyNotFoundException`.
        /// </summary>
        private string Value(string key)
        {
            Control control =
                _fields[key];

            return control switch
            {
                TextBox text =>
                    text.Text.Trim(),

                ComboBox box =>
                    Tag(box),

                CalendarDatePicker date =>
                    AlmanacValues.WireDate(
                        date.Date),

                _ =>
                    throw
                        new AlmanacValueException(
                            false)
            };
        }

        /// <summary>
        /// Converts the field's string through `CenterFinanceContract.Reference`, passing
        /// `optional` on, so the parsing and empty-value rules are those of that method.
        /// </summary>
        private long Number(
            string key,
            bool optional = false)
        {
            return CenterFinanceContract.Reference(
                Value(key),
                optional);
        }

        /// <summary>
        /// Runs on every field edit; nothing happens while `_loading` or `_calculating` is set.
        /// </summary>
        private void Changed()
        {
            if (_loading || _calculating)
            {
                return;
            }

            // `ManagementChanged` and `AutoPart` run before the baseline check, so they run even
            // when the edit leaves the fields equal to the baseline.
            ManagementChanged();

            AutoPart();

            // If the fields deep-equal `_baseline`, staged state is kept, so reverting to the
            // loaded values does not invalidate a preview. If `ReadFields` throws, the exception
            // is swallowed and the edit is treated as a change.
            try
            {
                if (_baseline != null
                    && JToken.DeepEquals(
                        ReadFields(),
                        _baseline))
                {
                    return;
                }
            }
            catch
            {
            }

            // A real edit bumps the epoch and discards the staged flag, the preview, the pending
            // fields and the confirmation, then re-evaluates `Enable`.
            _editEpoch++;
            _staged = false;
            _preview = null;
            _pendingFields = null;

            _confirm.IsChecked = false;

            Enable();
        }

        /// <summary>
        /// True only when a baseline exists and the current fields deep-equal it; a null baseline
        /// or a throwing `ReadFields` gives false.
        /// </summary>
        private bool Clean
        {
            get
            {
                try
                {
                    return _baseline != null
                        && JToken.DeepEquals(
                            _baseline,
                            ReadFields());
                }
                catch
                {
                    return false;
                }
            }
        }
    }
}
