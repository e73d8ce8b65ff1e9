/*
 * Shows an administrator's security and privacy screen for one school. It loads audit entries,
 * consents, retention policies and backup manifests through SchoolStructureService and lists them,
 * while the audit, consent, retention and backup buttons open sections of NativeWorkspacePage.
 * Navigation supplies the user, school, owner window and language; ApplyLanguage sets every label
 * and choice list and rebinds, and LoadAsync replaces _data and rebinds again. One _busy flag, set
 * through SetBusy, is shared by every server and file action, so only one runs at a time and the
 * buttons stay disabled meanwhile. Export writes a password-protected partial archive, and
 * verification checks a portable or legacy package, each wrapped in a client audit action.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.UI;
using Microsoft.UI.Windowing;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Controls.Primitives;
using Microsoft.UI.Xaml.Media;
using Microsoft.UI.Xaml.Navigation;
using root;
using TranslateX;
using WinRT.Interop;
using Windows.UI;

namespace Almanac;

public sealed partial class SecurityCenterPage : Microsoft.UI.Xaml.Controls.Page
{
    /// <summary>
    /// Stays null when navigation is rejected, and every handler checks it or _navigation before
    /// acting.
    /// </summary>
    private SchoolStructureService _service;
    /// <summary>
    /// Latest server snapshot; BindData does nothing until the first successful read sets it.
    /// </summary>
    private Almanac_Structure_Data_Out _data;
    private User _user;
    private User_Connection _school;
    /// <summary>
    /// Window handle the file pickers are bound to, since pickers in a desktop WinUI app need an
    /// owner window.
    /// </summary>
    private nint _ownerHwnd;
    private LanguageX _language;
    /// <summary>
    /// True while a load, save, export or verify runs, so a second request started meanwhile
    /// returns at once.
    /// </summary>
    private bool _busy;
    /// <summary>
    /// Kept so the navigation buttons can pass the same context on with only Section changed.
    /// </summary>
    private SchoolModuleNavigation _navigation;

    public SecurityCenterPage() => InitializeComponent();

    protected override async void OnNavigatedTo(NavigationEventArgs e)
    {
        base.OnNavigatedTo(e);
        // Any other parameter, or a role that is not administrator, leaves the page with all
        // fields null, so no handler reaches the service.
        if (e.Parameter is not SchoolModuleNavigation navigation
            || !SchoolModuleAccess.IsAdministrator(navigation.School.Role))
            return;
        _navigation = navigation;
        _user = navigation.User;
        _school = navigation.School;
        _ownerHwnd = navigation.OwnerHwnd;
        _service = new SchoolStructureService(_user, _school);
        // Language is applied before loading so _language is set when LoadAsync translates its
        // status text; BindData inside ApplyLanguage returns early here because _data is still
        // null.
        ApplyLanguage(navigation.Language);
        await LoadAsync();
    }

    public void ApplyLanguage(LanguageX language)
    {
        PagePresentation.Apply(this, language);

        _language = language;
        // Only Arabic is laid out right to left here; every other language is left to right.
        FlowDirection = language == LanguageX.Arapski ? FlowDirection.RightToLeft : FlowDirection.LeftToRight;
        HeadingText.Text = T("Безбедност и приватност");
        RefreshButton.Content = T("Освежи");
        AuditTab.Header=T("Дневник на активности");
        OpenAuditButton.Content = KindergartenService.Translate("Ревизиска евиденција", _language);
        AuditInfo.Text = KindergartenService.Translate("Наследен училишен дневник. Новата ревизиска евиденција има одделна покриеност и корелации.", _language);
        ConsentTab.Header=T("Согласности");
        RetentionTab.Header=T("Задржување податоци");
        BackupTab.Header=T("Архиви и обновување");
        BackupInfo.Text = T("Локалниот пакет е делумен училишен архив. Проверка на пакет не е обновување на установа.");
        OpenBackupsButton.Content = T("Серверски резервни копии и обновување");
        StudentBox.Header=T("Ученик"); GuardianBox.Header=T("Родител"); ConsentTypeBox.Header=T("Тип на согласност");
        GrantedBox.Header=T("Одлука"); ExpiryDate.Header=T("Важи до"); ConsentNoteBox.Header=T("Забелешка");
        SaveConsentButton.Content=KindergartenService.Translate("Отвори согласности", _language);
        ConsentInfo.Text = KindergartenService.Translate("Наследени записи: не се автоматски важечки согласности. Користете го новиот работен простор.", _language);
        // The consent editors stay hidden; consent work happens in the workspace section the
        // consent button opens.
        foreach (var c in new FrameworkElement[]{StudentBox,GuardianBox,ConsentTypeBox,GrantedBox,ExpiryDate,ConsentNoteBox})
            c.Visibility=Visibility.Collapsed;
        RetentionCategoryBox.Header=T("Категорија"); RetentionMonthsBox.Header=T("Месеци"); LegalBasisBox.Header=T("Правна основа"); ExpiryActionBox.Header=T("Постапка по истек");
        SaveRetentionButton.Content=KindergartenService.Translate("Барања за лични податоци", _language);
        RetentionInfo.Text = KindergartenService.Translate("Наследени политики: користете ја новата постапка за рокови, правни забрани и барања.", _language);
        foreach (var c in new FrameworkElement[]{RetentionCategoryBox,RetentionMonthsBox,LegalBasisBox,ExpiryActionBox})
            c.Visibility=Visibility.Collapsed;
        CreateManifestButton.Content=T("Наследен manifest");
        CreateManifestButton.Visibility=Visibility.Collapsed;
        ExportBackupButton.Content=T("Извези делумен училишен архив");
        VerifyBackupButton.Content=T("Провери архивски пакет");

        // Rebuilding these sources on each call resets each selection to the first item and gives
        // the labels in the current language.
        ConsentTypeBox.ItemsSource = new[]
        {
            new ChoiceItem("student_data_processing",T("Обработка на ученички податоци")),
            new ChoiceItem("photo_video",T("Фотографија и видео")),
            new ChoiceItem("third_party_services",T("Надворешни образовни услуги")),
            new ChoiceItem("research_analytics",T("Анонимна анализа и истражување"))
        };
        ConsentTypeBox.SelectedIndex=0;
        GrantedBox.ItemsSource = new[] { new ChoiceItem(true, T("Одобрено")), new ChoiceItem(false, T("Одбиено")) };
        GrantedBox.SelectedIndex=0;
        RetentionCategoryBox.ItemsSource = new[]
        {
            new ChoiceItem("student_records",T("Ученички досиеја")),new ChoiceItem("assessment_results",T("Оценување и резултати")),
            new ChoiceItem("attendance",T("Присуство")),new ChoiceItem("communications",T("Комуникации")),new ChoiceItem("audit_security",T("Audit и безбедност"))
        };
        RetentionCategoryBox.SelectedIndex=0;
        ExpiryActionBox.ItemsSource = new[] { new ChoiceItem("archive",T("Архивирај")), new ChoiceItem("anonymize",T("Анонимизирај")), new ChoiceItem("delete",T("Избриши")), new ChoiceItem("review",T("Рачна проверка")) };
        ExpiryActionBox.SelectedIndex=0;
        // Rebinds the lists so text built with T, such as the approved or declined label and the
        // months word, is redrawn in the new language.
        BindData();
    }

    private string T(string value) => KindergartenService.Translate(value, _language);
    /// <summary>
    /// Returns null both when nothing is selected and when the item's value is not a T; the class
    /// constraint is needed for the as cast, so GrantedBox's bool values cannot be read this way.
    /// </summary>
    private static T Selected<T>(ComboBox box) where T : class =>
        (box.SelectedItem as ChoiceItem)?.Value as T;

    private async void Refresh_Click(object sender, RoutedEventArgs e) => await LoadAsync();

    private async Task LoadAsync()
    {
        // Skipped before a valid navigation and while another request is running.
        if (_service is null || _busy) return;
        SetBusy(true);
        // Failures are shown in the status bar instead of thrown, since this runs from async void
        // handlers; finally always clears the busy state.
        try
        {
            // The read goes through SaveAsync with the action read_security, and the reply
            // replaces _data as a whole.
            _data = await _service.SaveAsync(new Almanac_Structure_Data_In { Action="read_security" });
            BindData();
            ShowStatus(T("Податоците се освежени."), false);
        }
        catch (Exception error) { EditConflictPresentation.ClearSelection(this, error); ShowStatus(error.Message, true); }
        finally { SetBusy(false); }
    }

    private void BindData()
    {
        if (_data is null) return;
        // The selected IDs are taken before the sources are replaced, so a refresh keeps the same
        // student and guardian; if that ID is gone the first entry is chosen, and an empty list
        // leaves no selection.
        var studentId=Selected<Almanac_Student>(StudentBox)?.ID;
        var guardianId = Selected<Almanac_Guardian>(GuardianBox)?.ID;
        var students = _data.Students.OrderBy(item => item.Display_Name).Select(item => new ChoiceItem(item, item.Display_Name)).ToList();
        var guardians = _data.Guardians.OrderBy(item => item.Display_Name).Select(item => new ChoiceItem(item, item.Display_Name)).ToList();
        StudentBox.ItemsSource = students; GuardianBox.ItemsSource = guardians;
        StudentBox.SelectedItem = students.FirstOrDefault(item => ((Almanac_Student)item.Value).ID==studentId)??students.FirstOrDefault();
        GuardianBox.SelectedItem = guardians.FirstOrDefault(item => ((Almanac_Guardian)item.Value).ID == guardianId) ?? guardians.FirstOrDefault();
        // Audit, consent and manifest rows are newest first by ID, and retention policies are
        // sorted by category. Null text becomes an empty string so each row has every cell; an
        // audit row has four: time, action, "type #id" and user.
        AuditList.ItemsSource = _data.Audit_Log.OrderByDescending(item => item.ID)
            .Select(item => new TableRow(new[] { item.Created_At ?? "", item.Action_Name ?? "", $"{item.Entity_Type} #{item.Entity_ID}", $"{item.User_ID}" })).ToList();
        ConsentList.ItemsSource = _data.Privacy_Consents.OrderByDescending(item => item.ID)
            .Select(item => new TableRow(new[] { item.Student_Name ?? "", item.Guardian_Name ?? "", item.Consent_Type ?? "", (item.Granted ? T("Одобрено") : T("Одбиено")) ?? "", item.Expires_At ?? "" })).ToList();
        RetentionList.ItemsSource = _data.Retention_Policies.OrderBy(item => item.Data_Category)
            .Select(item => new ChoiceItem(item, $"{item.Data_Category} · {item.Retention_Months} {T("месеци")} · {item.Legal_Basis} · {item.Action_On_Expiry}")).ToList();
        ManifestList.ItemsSource = _data.Backup_Manifests.OrderByDescending(item => item.ID)
            .Select(item => new TableRow(new[] { item.Created_At ?? "", item.Backup_Type ?? "", item.Status ?? "", item.Checksum_Value ?? "", item.Note ?? "" })).ToList();
    }

    private void OpenAudit_Click(object sender,RoutedEventArgs e)
    {
        if (_navigation is null||_busy) return;
        // The record copy keeps user, school, window and language and changes only the section.
        Frame.Navigate(typeof(NativeWorkspacePage),_navigation with{Section="security_audit"});
    }

    private void SaveConsent_Click(object sender,RoutedEventArgs e)
    {
        if (_navigation is null||_busy) return;
        // Opens the consents section of the workspace; no consent is written from this page.
        Frame.Navigate(typeof(NativeWorkspacePage),_navigation with{Section="consents"});
    }

    private void SaveRetention_Click(object sender,RoutedEventArgs e)
    {
        if (_navigation is null||_busy) return;
        // Opens the privacy requests section; the retention editors on this page stay hidden.
        Frame.Navigate(typeof(NativeWorkspacePage),_navigation with{Section="privacy_requests"});
    }

    private void RetentionList_SelectionChanged(object sender, Microsoft.UI.Xaml.Controls.SelectionChangedEventArgs e)
    {
        // Copies the chosen policy into the retention editors. If its category or expiry action
        // has no matching choice, FirstOrDefault yields null and that box is cleared; the string
        // casts hold because every value in those two boxes is a string.
        if ((RetentionList.SelectedItem as ChoiceItem)?.Value is not Almanac_Retention_Policy policy) return;
        RetentionCategoryBox.SelectedItem=RetentionCategoryBox.Items.OfType<ChoiceItem>().FirstOrDefault(item=>(string)item.Value==policy.Data_Category);
        // Invariant culture keeps the month count free of locale-specific digits or grouping.
        RetentionMonthsBox.Text=policy.Retention_Months.ToString(System.Globalization.CultureInfo.InvariantCulture);
        LegalBasisBox.Text = policy.Legal_Basis;
        ExpiryActionBox.SelectedItem=ExpiryActionBox.Items.OfType<ChoiceItem>().FirstOrDefault(item=>(string)item.Value==policy.Action_On_Expiry);
    }

    private async void CreateManifest_Click(object sender, RoutedEventArgs e)
    {
        // Goes through SaveAsync, so it is ignored while busy and rebinds from the returned data.
        await SaveAsync(new Almanac_Structure_Data_In { Action="create_backup_manifest", Backup_Type="integrity_snapshot", Note="Created from Almanac security center" }, T("Проверката на интегритет е зачувана."));
    }

    private void OpenBackups_Click(object sender,RoutedEventArgs e)
    {
        if (_navigation is null||_busy) return;
        Frame.Navigate(typeof(NativeWorkspacePage),_navigation with{Section="security_backups"});
    }

    private async void ExportBackup_Click(object sender,RoutedEventArgs e)
    {
        // Needs a valid navigation and no running request.
        if (_service is null||_user is null||_school is null||_busy) return;
        SetBusy(true);
        try
        {
            // Checked before prompting, so an export the role cannot perform fails before a
            // password is asked for; the exception text lands in the status bar.
            _service.RequireExport();
            var password=await BackupPasswordDialog.AskAsync(XamlRoot,ActualTheme,_language,true);
            // Dismissing the password dialog returns before any audit action starts; finally still
            // clears busy.
            if (password is null) return;
            // await using disposes the audit action however the block exits; CancelAsync and
            // CompleteAsync below mark the user-cancelled and finished outcomes.
            await using var audit=await ClientAuditAction.BeginAsync(_user,_school.Company_ID,_school.Role,"backup","backup");
            // The suggested name ends in the current UTC time as yyyyMMdd-HHmmss with invariant
            // digits.
            var picker=new Windows.Storage.Pickers.FileSavePicker
            {
                SuggestedFileName="almanac-school-partial-"+DateTimeOffset.UtcNow.ToString("yyyyMMdd-HHmmss",System.Globalization.CultureInfo.InvariantCulture)
            };
            picker.FileTypeChoices.Add(T("Делумен училишен архив"),new List<string>{".almanac-backup"});
            InitializeWithWindow.Initialize(picker,_ownerHwnd);
            var file=await picker.PickSaveFileAsync();
            if (file is null){await audit.CancelAsync();return;}
            // Data is read again at export time rather than taken from _data, and the export right
            // is checked again after that read, just before the archive is built.
            var fresh=await _service.ReadAsync();
            _service.RequireExport();
            // Building runs on a worker thread to keep the UI responsive; WriteVerifiedAsync gets
            // the same school and password, matching the read-back the success message reports.
            var bytes=await Task.Run(()=>PortableSchoolArchive.Create(fresh,_school,password));
            await PortableSchoolArchive.WriteVerifiedAsync(file.Path,bytes,_school,password);
            await audit.CompleteAsync();
            // The checksum shown is over the archive bytes that were built and written.
            ShowStatus(T("Делумниот архив е запишан и прочитан назад. Ова не е доказ за restore.")+" SHA-256 "+AlmanacBackupService.Checksum(bytes),false);
        }
        catch (Exception error) { EditConflictPresentation.ClearSelection(this, error); ShowStatus(error.Message, true); }
        finally { SetBusy(false); }
    }

    private async void VerifyBackup_Click(object sender,RoutedEventArgs e)
    {
        // Unlike export this needs no service; the role's read access to sensitive data is checked
        // first.
        if (_user is null||_school is null||_busy) return;
        SetBusy(true);
        try
        {
            SensitiveDataAccess.RequireAll(_school.Role, SensitiveDataAccess.Operation.Read);
            await using var audit=await ClientAuditAction.BeginAsync(_user,_school.Company_ID,_school.Role,"backup","backup");
            var picker=new Windows.Storage.Pickers.FileOpenPicker{FileTypeFilter={".almanac-backup"}};
            InitializeWithWindow.Initialize(picker,_ownerHwnd);
            var file=await picker.PickSingleFileAsync();
            if (file is null){await audit.CancelAsync();return;}
            var package=await PortableSchoolArchive.ReadBoundedAsync(file.Path);
            // Packages not recognized as portable take the legacy path, which asks no password and
            // is checked against the current user and school.
            if(!PortableSchoolArchive.IsPortable(package))
            {
                await Task.Run(()=>AlmanacBackupService.Verify(package,_user,_school));
                await audit.CompleteAsync();
                ShowStatus(T("Legacy пакетот се дешифрира со тековната најава. Нема потврден институциски опфат или restore."),false);
            }
            else
            {
                // Portable packages need a password, and dismissing the dialog cancels the audit
                // action.
                var password=await BackupPasswordDialog.AskAsync(XamlRoot,ActualTheme,_language,false);
                if(password is null){await audit.CancelAsync();return;}
                var summary=await Task.Run(()=>PortableSchoolArchive.Verify(package,_school,password));
                await audit.CompleteAsync();
                // CreatedAtUtc is passed to DisplayInstant as an ISO 8601 round-trip string,
                // followed by the SHA-256 of the package bytes as read.
                ShowStatus(T("Делумниот архив е валиден. Нема извршено restore.")+" "+AlmanacValues.DisplayInstant(summary.CreatedAtUtc.ToString("O"),_language)+" · SHA-256 "+AlmanacBackupService.Checksum(package),false);
            }
        }
        catch (Exception error) { EditConflictPresentation.ClearSelection(this, error); ShowStatus(error.Message, true); }
        finally { SetBusy(false); }
    }

    /// <summary>
    /// Shared path for server writes: the reply replaces _data and is rebound as in LoadAsync, with
    /// errors shown rather than thrown.
    /// </summary>
    private async Task SaveAsync(Almanac_Structure_Data_In request, string success)
    {
        if (_service is null || _busy) return;
        SetBusy(true);
        try
        {
            _data = await _service.SaveAsync(request);
            BindData();
            ShowStatus(success, false);
        }
        catch (Exception error) { EditConflictPresentation.ClearSelection(this, error); ShowStatus(error.Message, true); }
        finally { SetBusy(false); }
    }

    private void SetBusy(bool busy)
    {
        _busy = busy;
        // The chained assignment enables or disables all eight buttons together.
        RefreshButton.IsEnabled = SaveConsentButton.IsEnabled = SaveRetentionButton.IsEnabled = OpenAuditButton.IsEnabled=OpenBackupsButton.IsEnabled=CreateManifestButton.IsEnabled = ExportBackupButton.IsEnabled = VerifyBackupButton.IsEnabled = !busy;
        LoadingRing.IsActive = busy;
        LoadingRing.Visibility = busy ? Visibility.Visible : Visibility.Collapsed;
    }

    private void ShowStatus(string message, bool error)
    {
        message = KindergartenService.Translate(message, _language);
        Status.Severity = error ? InfoBarSeverity.Error : InfoBarSeverity.Success;
        Status.Message = KindergartenService.Translate(message, _language);
        Status.IsOpen = true;
    }
    /// <summary>
    /// ToString returns Label so lists and combo boxes show the label; Value holds a string key, a
    /// bool, or the entity record itself.
    /// </summary>
    private sealed record ChoiceItem(object Value, string Label) { public override string ToString() => Label; }
}
