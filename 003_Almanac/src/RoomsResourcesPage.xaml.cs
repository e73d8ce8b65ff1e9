/*
 * Administrator page for listing and editing a school's rooms and resources. Navigation creates
 * the service, applies the language and loads data. Each load or save fetches a fresh snapshot
 * into `_data`, which `BindData` turns into sorted list rows and the room picker. `SetBusy` and
 * the `_busy` flag keep loads and saves from overlapping, and failures appear in the `Status` bar
 * instead of propagating.
 */
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Navigation;
using root;
using System;
using System.Linq;
using System.Threading.Tasks;
using TranslateX;

namespace Almanac;

public sealed partial class RoomsResourcesPage : Page
{
    public RoomsResourcesPage()
    {
        this.InitializeComponent();
    }

    /// <summary>
    /// Stays null unless navigation succeeded for an administrator, and `LoadAsync` and `SaveAsync`
    /// do nothing while it is null.
    /// </summary>
    SchoolStructureService? _service;
    /// <summary>
    /// Latest snapshot returned by `ReadAsync`; `BindData` ignores it while null.
    /// </summary>
    root.Almanac_Structure_Data_Out? _data;
    LanguageX _language;
    /// <summary>
    /// Set and cleared only through `SetBusy`, so a second refresh or save started mid-request
    /// returns immediately.
    /// </summary>
    bool _busy;
    protected override async void OnNavigatedTo(NavigationEventArgs e)
    {
        base.OnNavigatedTo(e);
        // A missing or wrong parameter, or a non-administrator role, leaves the page unloaded with
        // no message.
        if (e.Parameter is not SchoolModuleNavigation navigation)
        {
            return;
        }
        if (!SchoolModuleAccess.IsAdministrator(navigation.School.Role))
        {
            return;
        }
        _service = new(navigation.User, navigation.School);
        this.ApplyLanguage(navigation.Language);
        await this.LoadAsync();
    }
    public void ApplyLanguage(LanguageX language)
    {
        PagePresentation.Apply(this, language);
        // Must be stored before the `T` calls below, which read `_language`.
        _language = language;
        this.FlowDirection = language is LanguageX.Arapski ? FlowDirection.RightToLeft : FlowDirection.LeftToRight;
        HeadingText.Text = T("Училници и ресурси");
        RefreshButton.Content = T("Освежи");
        RoomHeading.Text = RoomsListHeading.Text = T("Простории");
        ResourceHeading.Text = ResourcesListHeading.Text = T("Ресурси");
        RoomCodeBox.Header = T("Шифра на просторија");
        RoomNameBox.Header = T("Назив на просторија");
        RoomTypeBox.Header = T("Тип на просторија");
        CapacityBox.Header = T("Капацитет");
        LocationBox.Header = T("Локација");
        AccessibilityBox.Header = T("Пристапност");
        RoomNoteBox.Header = T("Забелешка");
        SaveRoomButton.Content = T("Зачувај просторија");
        ResourceCodeBox.Header = T("Шифра на ресурс");
        ResourceNameBox.Header = T("Назив на ресурс");
        ResourceTypeBox.Header = T("Тип на ресурс");
        QuantityBox.Header = T("Количина");
        ConditionBox.Header = T("Состојба");
        ResourceRoomBox.Header = T("Просторија");
        ResourceNoteBox.Header = T("Забелешка");
        SaveResourceButton.Content = T("Зачувај ресурс");
        // Each option pairs a fixed code, which is what gets saved, with a translated label.
        // Rebuilding these lists on every language change resets each selection to the first
        // entry.
        RoomTypeBox.ItemsSource = new[]
        {
            new Option("classroom", T("Училница")), new Option("laboratory", T("Лабораторија")), new Option("cabinet", T("Кабинет")),
            new Option("library", T("Библиотека")), new Option("gym", T("Спортска сала")), new Option("other", T("Друго"))
        };
        RoomTypeBox.SelectedIndex = 0;
        ResourceTypeBox.ItemsSource = new[]
        {
            new Option("technology", T("Технологија")), new Option("furniture", T("Мебел")), new Option("laboratory", T("Лабораториска опрема")),
            new Option("sports", T("Спортска опрема")), new Option("accessibility", T("Опрема за пристапност")), new Option("other", T("Друго"))
        };
        ResourceTypeBox.SelectedIndex = 0;
        ConditionBox.ItemsSource = new[]
        {
            new Option("available", T("Достапно")), new Option("in_use", T("Во употреба")), new Option("maintenance", T("Одржување")), new Option("retired", T("Повлечено"))
        };
        ConditionBox.SelectedIndex = 0;
        // Defaults quantity to 1 only when the box is empty, so a value the user typed survives a
        // language switch.
        if (string.IsNullOrWhiteSpace(QuantityBox.Text))
        {
            QuantityBox.Text = "1";
        }
        // Rebinds so the room picker's no-room label is translated too; before the first load
        // `_data` is null and this returns.
        this.BindData();
    }
    /// <summary>
    /// Translates through the service using whatever language was last applied.
    /// </summary>
    string T(string text) => KindergartenService.Translate(text, _language);
    async void Refresh_Click(object sender, RoutedEventArgs e) => await this.LoadAsync();
    async Task LoadAsync()
    {
        if (_service is null || _busy)
        {
            return;
        }
        this.SetBusy(true);
        try
        {
            _data = await _service.ReadAsync();
            this.BindData();
            Status.IsOpen = false;
        }
        catch (Exception failure)
        {
            // The failure is handed to `EditConflictPresentation` before the message is shown.
            // `_data` keeps its previous value.
            EditConflictPresentation.ClearSelection(this, failure);
            this.ShowStatus(failure.Message, true);
        }
        finally
        {
            this.SetBusy(false);
        }
    }
    void BindData()
    {
        if (_data is null)
        {
            return;
        }
        // Rows are ordered by code; null text fields become empty cells and capacity or quantity
        // is shown as its number.
        RoomsList.ItemsSource = _data.Rooms
            .OrderBy(item => item.Room_Code)
            .Select(item => new TableRow([item.Room_Code ?? "", item.Name ?? "", item.Room_Type ?? "", $"{item.Capacity}"]))
            .ToList();
        ResourcesList.ItemsSource = _data.School_Resources
            .OrderBy(item => item.Resource_Code)
            .Select(item => new TableRow([item.Resource_Code ?? "", item.Name ?? "", $"{item.Quantity}", item.Room_Name ?? ""]))
            .ToList();
        // Index 0 is a no-room entry with a null room, so saving with it selected sends a null
        // `Room_ID`.
        ResourceRoomBox.ItemsSource = new[] { new RoomOption(null, T("Без просторија")) }
            .Concat(_data.Rooms.OrderBy(item => item.Room_Code).Select(item => new RoomOption(item, $"{item.Room_Code} · {item.Name}")))
            .ToList();
        ResourceRoomBox.SelectedIndex = 0;
    }
    async void SaveRoom_Click(object sender, RoutedEventArgs e)
    {
        // Capacity must parse as a non-negative integer. For example "-3" parses but is rejected,
        // and "abc" fails to parse; both show the same error.
        if (string.IsNullOrWhiteSpace(RoomCodeBox.Text) || string.IsNullOrWhiteSpace(RoomNameBox.Text) || !int.TryParse(CapacityBox.Text, out var capacity) || capacity < 0)
        {
            this.ShowStatus(T("Внеси код, назив и валиден капацитет."), true);
            return;
        }
        await this.SaveAsync(new root.Almanac_Structure_Data_In
        {
            Action = "save_room",
            Room_Code = RoomCodeBox.Text.Trim(),
            Name = RoomNameBox.Text.Trim(),
            Room_Type = (RoomTypeBox.SelectedItem as Option)?.Code ?? "classroom",
            Capacity = capacity,
            Location = LocationBox.Text.Trim(),
            Accessibility_Features = AccessibilityBox.Text.Trim(),
            Note = RoomNoteBox.Text.Trim()
        }, "Просторот е зачуван.");
    }
    async void SaveResource_Click(object sender, RoutedEventArgs e)
    {
        // Same checks as for rooms. Quantity "0" is accepted, but negative or non-numeric text is
        // not.
        if (string.IsNullOrWhiteSpace(ResourceCodeBox.Text) || string.IsNullOrWhiteSpace(ResourceNameBox.Text) || !int.TryParse(QuantityBox.Text, out var quantity) || quantity < 0)
        {
            this.ShowStatus(T("Внеси код, назив и валидна количина."), true);
            return;
        }
        await this.SaveAsync(new root.Almanac_Structure_Data_In
        {
            Action = "save_school_resource",
            Resource_Code = ResourceCodeBox.Text.Trim(),
            Name = ResourceNameBox.Text.Trim(),
            Resource_Type = (ResourceTypeBox.SelectedItem as Option)?.Code ?? "other",
            Quantity = quantity,
            Condition_Status = (ConditionBox.SelectedItem as Option)?.Code ?? "available",
            Room_ID = (ResourceRoomBox.SelectedItem as RoomOption)?.Room?.ID,
            Note = ResourceNoteBox.Text.Trim()
        }, "Ресурсот е зачуван.");
    }
    /// <summary>
    /// Saves, then re-reads the whole snapshot so both lists and the room picker show the stored
    /// state. `message` is translated only on success. On failure the editor fields keep their
    /// contents for another try.
    /// </summary>
    async Task SaveAsync(Almanac_Structure_Data_In input, string message)
    {
        if (_service is null || _busy)
        {
            return;
        }
        this.SetBusy(true);
        try
        {
            await _service.SaveAsync(input);
            _data = await _service.ReadAsync();
            this.BindData();
            this.ShowStatus(T(message), false);
        }
        catch (Exception failure)
        {
            EditConflictPresentation.ClearSelection(this, failure);
            this.ShowStatus(failure.Message, true);
        }
        finally
        {
            this.SetBusy(false);
        }
    }
    void SetBusy(bool busy)
    {
        _busy = busy;
        // Disables all three buttons and makes the editor panel ignore input while a request is
        // running.
        RefreshButton.IsEnabled = SaveRoomButton.IsEnabled = SaveResourceButton.IsEnabled = !busy;
        EditorPanel.IsHitTestVisible = !busy;
        LoadingRing.IsActive = busy;
        LoadingRing.Visibility = busy ? Visibility.Visible : Visibility.Collapsed;
    }
    void ShowStatus(string message, bool error)
    {
        // Both the incoming message, including raw exception text, and the result are passed
        // through the translator with the current language.
        message = KindergartenService.Translate(message, _language);
        Status.Severity = error ? InfoBarSeverity.Error : InfoBarSeverity.Success;
        Status.Message = KindergartenService.Translate(message, _language);
        Status.IsOpen = true;
    }
    /// <summary>
    /// Returning `Label` from `ToString` makes the combo boxes display the label, while `Code` is
    /// what gets saved.
    /// </summary>
    sealed record Option(string Code, string Label)
    {
        public override string ToString() => Label;
    }
    /// <summary>
    /// A null `Room` marks the no-room choice.
    /// </summary>
    sealed record RoomOption(root.Almanac_Room? Room, string Label)
    {
        public override string ToString() => Label;
    }
}
