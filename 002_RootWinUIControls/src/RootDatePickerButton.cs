/*
 * Shows a chosen day as numeric text on a compact button that opens a flyout holding a
 * CalendarView and three action buttons. A pick in the calendar, the Today button or an assignment
 * to SelectedDate all end in SynchronizeDate. SynchronizeDate updates the button text, mirrors the
 * value into the calendar and raises SelectedDateChanged. ClearDate takes a separate path and only
 * empties the calendar. The _synchronizing flag stops the calendar's own change event from
 * re-entering that path while code edits its selection, and LanguageCode chooses both the calendar
 * culture and the captions.
 */
using System;
using System.Globalization;
using Microsoft.UI;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Controls.Primitives;
using Microsoft.UI.Xaml.Media;

namespace Root.WinUI.Controls;

public sealed class RootDatePickerButton : Button
{
    /// <summary>
    /// The default is DateTimeOffset.Now read once when the metadata is built, so every instance
    /// starts with that same value until the constructor replaces it with the current time.
    /// </summary>
    public static readonly DependencyProperty SelectedDateProperty =
        DependencyProperty.Register(
            nameof(SelectedDate),
            typeof(DateTimeOffset),
            typeof(RootDatePickerButton),
            new PropertyMetadata(DateTimeOffset.Now, OnSelectedDatePropertyChanged));

    /// <summary>
    /// Any code is cut to its first segment by NormalizeLanguage, and unknown codes fall back to
    /// the same captions and culture as this default.
    /// </summary>
    public static readonly DependencyProperty LanguageCodeProperty =
        DependencyProperty.Register(
            nameof(LanguageCode),
            typeof(string),
            typeof(RootDatePickerButton),
            new PropertyMetadata("mk", OnLanguageCodePropertyChanged));

    private readonly CalendarView _calendar;
    private readonly Flyout _calendarFlyout;
    private readonly Button _todayButton;
    private readonly Button _clearButton;
    private readonly Button _closeButton;
    /// <summary>
    /// True while code changes _calendar.SelectedDates, so Calendar_SelectedDatesChanged ignores
    /// those changes instead of feeding them back into SelectDate.
    /// </summary>
    private bool _synchronizing;

    public RootDatePickerButton()
    {
        Width = 102;
        MinWidth = 0;
        Height = 30;
        FontSize = 13;
        CornerRadius = new CornerRadius(4);
        HorizontalContentAlignment = HorizontalAlignment.Center;
        VerticalContentAlignment = VerticalAlignment.Center;
        Padding = new Thickness(8, 0, 8, 0);

        _calendar = new CalendarView
        {
            SelectionMode = CalendarViewSelectionMode.Single,
            IsTodayHighlighted = true,
            FirstDayOfWeek = Windows.Globalization.DayOfWeek.Monday,
        };
        _calendar.HorizontalAlignment = HorizontalAlignment.Center;
        _calendar.SelectedDatesChanged += Calendar_SelectedDatesChanged;

        _calendarFlyout = new Flyout();
        _todayButton = ActionButton();
        _clearButton = ActionButton();
        _closeButton = ActionButton();
        // Today stores the current moment, time of day included, and then closes the flyout.
        _todayButton.Click += (_, _) =>
        {
            SelectDate(DateTimeOffset.Now);
            _calendarFlyout.Hide();
        };
        _clearButton.Click += (_, _) =>
        {
            ClearDate();
            _calendarFlyout.Hide();
        };
        _closeButton.Click += (_, _) => _calendarFlyout.Hide();

        var actions = new Grid
        {
            Margin = new Thickness(8, 4, 8, 8),
            ColumnSpacing = 8,
        };
        actions.ColumnDefinitions.Add(new ColumnDefinition());
        actions.ColumnDefinitions.Add(new ColumnDefinition());
        actions.ColumnDefinitions.Add(new ColumnDefinition());
        actions.Children.Add(_todayButton);
        Grid.SetColumn(_clearButton, 1);
        actions.Children.Add(_clearButton);
        Grid.SetColumn(_closeButton, 2);
        actions.Children.Add(_closeButton);

        var panel = new StackPanel();
        panel.Children.Add(_calendar);
        panel.Children.Add(new Border
        {
            Height = 1,
            Margin = new Thickness(8, 0, 8, 4),
            Background = new SolidColorBrush(Colors.Gray) { Opacity = 0.35 },
        });
        panel.Children.Add(actions);
        _calendarFlyout.Content = panel;
        _calendarFlyout.Placement = FlyoutPlacementMode.BottomEdgeAlignedRight;
        // Captions and calendar culture are refreshed on every open, in addition to the
        // LanguageCode change callback.
        _calendarFlyout.Opened += (_, _) => ApplyLanguage();
        Flyout = _calendarFlyout;
        // ApplyLanguage first sets Content to the empty prompt because no date is chosen yet.
        // SelectDate then overwrites it, so the control starts with the current day shown and
        // SelectedDateChanged already raised once.
        ApplyLanguage();
        SelectDate(DateTimeOffset.Now);
    }

    public DateTimeOffset SelectedDate
    {
        get => (DateTimeOffset)GetValue(SelectedDateProperty);
        set => SetValue(SelectedDateProperty, value);
    }

    public string LanguageCode
    {
        get => (string)GetValue(LanguageCodeProperty);
        set => SetValue(LanguageCodeProperty, value);
    }

    /// <summary>
    /// Becomes false after ClearDate even though SelectedDate keeps its last value, so check this
    /// flag before trusting SelectedDate.
    /// </summary>
    public bool HasSelectedDate { get; private set; }

    public event EventHandler? SelectedDateChanged;

    /// <summary>
    /// Raises SelectedDateChanged although SelectedDate is unchanged, so handlers must read
    /// HasSelectedDate to tell a clear from a new pick. The flag around Clear keeps the calendar's
    /// change handler from reacting.
    /// </summary>
    public void ClearDate()
    {
        _synchronizing = true;
        _calendar.SelectedDates.Clear();
        _synchronizing = false;
        HasSelectedDate = false;
        Content = LocalizedText().Empty;
        SelectedDateChanged?.Invoke(this, EventArgs.Empty);
    }

    private static Button ActionButton() => new()
    {
        MinWidth = 86,
        Height = 32,
        HorizontalAlignment = HorizontalAlignment.Stretch,
        HorizontalContentAlignment = HorizontalAlignment.Center,
    };

    private static void OnSelectedDatePropertyChanged(DependencyObject sender, DependencyPropertyChangedEventArgs args)
    {
        if (sender is RootDatePickerButton picker)
        {
            picker.SynchronizeDate((DateTimeOffset)args.NewValue);
        }
    }

    private static void OnLanguageCodePropertyChanged(DependencyObject sender, DependencyPropertyChangedEventArgs args)
    {
        if (sender is RootDatePickerButton picker)
        {
            picker.ApplyLanguage();
        }
    }

    /// <summary>
    /// SetValue with an equal value raises no property-changed callback. After ClearDate, choosing
    /// the same day as the stored SelectedDate would otherwise leave HasSelectedDate false and the
    /// prompt showing, so this branch calls SynchronizeDate directly. An equal value while a date
    /// is already chosen changes nothing.
    /// </summary>
    private void SelectDate(DateTimeOffset value)
    {
        if (SelectedDate == value && !HasSelectedDate)
        {
            SynchronizeDate(value);
            return;
        }

        SelectedDate = value;
    }

    /// <summary>
    /// Content uses a fixed day.month.year pattern with the invariant culture, whatever
    /// LanguageCode is. For example, the fifth of March shows as 05.03 followed by the four-digit
    /// year. The calendar then gets the display date and exactly one selected date, and each edit
    /// to SelectedDates fires Calendar_SelectedDatesChanged, which returns early while the flag is
    /// set.
    /// </summary>
    private void SynchronizeDate(DateTimeOffset value)
    {
        HasSelectedDate = true;
        Content = value.ToString("dd.MM.yyyy", CultureInfo.InvariantCulture);
        // When the flag is already set, only the text and HasSelectedDate change, and the calendar
        // and the event are left alone.
        if (_synchronizing) return;

        _synchronizing = true;
        _calendar.SetDisplayDate(value);
        _calendar.SelectedDates.Clear();
        _calendar.SelectedDates.Add(value);
        _synchronizing = false;
        SelectedDateChanged?.Invoke(this, EventArgs.Empty);
    }

    private void ApplyLanguage()
    {
        _calendar.Language = CultureName(LanguageCode);
        _calendar.FirstDayOfWeek = Windows.Globalization.DayOfWeek.Monday;
        var text = LocalizedText();
        _todayButton.Content = text.Today;
        _clearButton.Content = text.Clear;
        _closeButton.Content = text.Close;
        // A chosen date keeps its numeric text, and only the empty prompt is translated.
        if (!HasSelectedDate) Content = text.Empty;
    }

    /// <summary>
    /// Handles user picks by sending the first selected date through SelectDate and then closing
    /// the flyout. An empty selection, as when the user deselects the current day, is ignored. In
    /// that case SelectedDate and HasSelectedDate stay unchanged while the calendar shows nothing
    /// selected.
    /// </summary>
    private void Calendar_SelectedDatesChanged(CalendarView sender, CalendarViewSelectedDatesChangedEventArgs args)
    {
        if (_synchronizing || sender.SelectedDates.Count == 0) return;
        SelectDate(sender.SelectedDates[0]);
        _calendarFlyout.Hide();
    }

    /// <summary>
    /// Returns captions for the three buttons and the prompt shown when no date is chosen. Any
    /// language not listed, including the normalized default, gets the last tuple.
    /// </summary>
    private (string Today, string Clear, string Close, string Empty) LocalizedText()
    {
        return NormalizeLanguage(LanguageCode) switch
        {
            "sq" => ("Sot", "Pastro", "Mbyll", "Zgjidh datën"),
            "tr" => ("Bugün", "Temizle", "Kapat", "Tarih seçin"),
            "en" => ("Today", "Clear", "Close", "Select date"),
            "de" => ("Heute", "Löschen", "Schließen", "Datum wählen"),
            "it" => ("Oggi", "Cancella", "Chiudi", "Seleziona data"),
            "fr" => ("Aujourd’hui", "Effacer", "Fermer", "Choisir la date"),
            "ru" => ("Сегодня", "Очистить", "Закрыть", "Выберите дату"),
            "es" => ("Hoy", "Limpiar", "Cerrar", "Seleccionar fecha"),
            "sr" => ("Данас", "Очисти", "Затвори", "Изабери датум"),
            "el" => ("Σήμερα", "Καθαρισμός", "Κλείσιμο", "Επιλογή ημερομηνίας"),
            "zh" => ("今天", "清除", "关闭", "选择日期"),
            "ar" => ("اليوم", "مسح", "إغلاق", "اختر التاريخ"),
            _ => ("Денес", "Исчисти", "Затвори", "Избери датум"),
        };
    }

    /// <summary>
    /// Keeps the text before the first hyphen or underscore, then trims and lowercases it. For
    /// example, "en-GB" gives "en" and " ZH_cn" gives "zh", while null, empty or whitespace input
    /// gives "mk".
    /// </summary>
    private static string NormalizeLanguage(string value)
    {
        if (string.IsNullOrWhiteSpace(value)) return "mk";
        var separator = value.IndexOfAny(['-', '_']);
        var language = separator >= 0 ? value[..separator] : value;
        return language.Trim().ToLowerInvariant();
    }

    /// <summary>
    /// Maps a normalized language to a full culture name for CalendarView.Language. Its list
    /// matches LocalizedText so the captions and the calendar agree, and unknown codes map to
    /// mk-MK.
    /// </summary>
    private static string CultureName(string languageCode)
    {
        return NormalizeLanguage(languageCode) switch
        {
            "sq" => "sq-AL",
            "tr" => "tr-TR",
            "en" => "en-US",
            "de" => "de-DE",
            "it" => "it-IT",
            "fr" => "fr-FR",
            "ru" => "ru-RU",
            "es" => "es-ES",
            "sr" => "sr-Cyrl-RS",
            "el" => "el-GR",
            "zh" => "zh-CN",
            "ar" => "ar-SA",
            _ => "mk-MK",
        };
    }
}
