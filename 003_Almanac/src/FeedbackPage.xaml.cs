/*
 * A WinUI page that lists feedback tickets from an AlmanacFeedbackService, shows one ticket's
 * messages and snapshot details, and submits new tickets. Navigation supplies the service inputs
 * and language, then LoadAsync fills the list; a selection change drives ShowTicketAsync, and a
 * 20-second timer re-fetches the selected ticket while the page is loaded. The _busy flag, set by
 * SetBusy around list loads and submissions, makes polling, refresh and submit skip while one of
 * them runs. Each fetched detail is checked against the current selection and _displayedDetail
 * before use, and marking messages read is queued as a low-priority dispatcher item that re-checks
 * the same conditions.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Microsoft.UI.Dispatching;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Navigation;
using TranslateX;

namespace Almanac;

public sealed partial class FeedbackPage : Page
{
    /// <summary>
    /// Started on Loaded and stopped on Unloaded, so ticks fire only while the page is in the
    /// visual tree.
    /// </summary>
    private readonly DispatcherTimer _poll = new() { Interval = TimeSpan.FromSeconds(20) };
    private AlmanacFeedbackService? _service;
    private LanguageX _language;
    private bool _busy;
    private IReadOnlyDictionary<string, object?>? _formSnapshot;
    /// <summary>
    /// True when navigation carried a form snapshot; it scopes ListAsync and picks which context
    /// label is shown.
    /// </summary>
    private bool _contextOnly;
    /// <summary>
    /// Detail currently bound to MessagesList; polling and the queued mark-read compare against it
    /// to drop results that arrive after the user has moved on.
    /// </summary>
    private FeedbackTicketDetail? _displayedDetail;
    /// <summary>
    /// Prevents overlapping polls, since a tick's async handler returns at its first await and a
    /// slow GetAsync could still be pending when the next tick fires.
    /// </summary>
    private bool _polling;

    public FeedbackPage()
    {
        InitializeComponent();
        _poll.Tick += async (_, _) => await PollAsync();
        Loaded += (_, _) => _poll.Start();
        Unloaded += (_, _) => _poll.Stop();
    }

    async Task PollAsync()
    {
        // Also skips when the hosting window is not visible, so a hidden page makes no network
        // calls.
        if (_busy || _polling || _service is null || !IsLoaded || XamlRoot?.IsHostVisible != true) return;
        _polling = true;
        try
        {
            if (TicketsList.SelectedItem is not FeedbackTicket selected) return;
            var id = selected.Id;
            var detail = await _service.GetAsync(id);
            // The selection, the page or the shown detail may have changed during the await.
            // Requiring _displayedDetail to match means polling only refreshes a ticket that
            // ShowTicketAsync has already displayed, not one still loading.
            if (_busy || detail is null || !IsLoaded || TicketsList.SelectedItem is not FeedbackTicket current || current.Id != id || _displayedDetail?.Ticket.Id != id) return;
            foreach (var message in detail.Messages) message.Language = _language;
            _displayedDetail = detail;
            MessagesList.ItemsSource = detail.Messages;
            // Unlike ShowTicketAsync, mark-read failures here are swallowed so a background tick
            // never opens an error bar.
            DispatcherQueue.TryEnqueue(DispatcherQueuePriority.Low, async () =>
            {
                if (!IsLoaded || XamlRoot?.IsHostVisible != true || _displayedDetail != detail || TicketsList.SelectedItem is not FeedbackTicket latest || latest.Id != id) return;
                try
                {
                    await _service.MarkReadAsync(id, detail.Messages);
                }
                catch
                {
                }
            });
        }
        catch
        {
            // Polling failures are ignored; the next tick retries.
        }
        finally
        {
            _polling = false;
        }
    }

    protected override async void OnNavigatedTo(NavigationEventArgs e)
    {
        base.OnNavigatedTo(e);
        // Without a FeedbackNavigation parameter _service stays null, and every handler that needs
        // it returns early.
        if (e.Parameter is not FeedbackNavigation navigation) return;
        _service = new AlmanacFeedbackService(navigation.User, navigation.School, navigation.ContextKey, navigation.ContextTitle, navigation.ContextRoute);
        _formSnapshot = navigation.FormSnapshot;
        _contextOnly = navigation.FormSnapshot is not null;
        ApplyLanguage(navigation.Language);
        await LoadAsync();
    }

    public void ApplyLanguage(LanguageX language)
    {
        PagePresentation.Apply(this, language);
        _language = language;
        // Only Arapski switches the page to right-to-left.
        FlowDirection = language == LanguageX.Arapski ? FlowDirection.RightToLeft : FlowDirection.LeftToRight;
        HeadingText.Text = LocalizationService.Get(language, "SupportTickets");
        RefreshButton.Content = T("Освежи");
        NewTicketHeading.Text = T("Нов тикет");
        TicketTitleBox.Header = T("Наслов");
        TicketDescriptionBox.Header = T("Опис");
        SubmitButton.Content = T("Испрати тикет");
        ContextText.Text = _contextOnly ? T("Контекст: наставна содржина") : T("Контекст: училиште");
        SnapshotHeading.Text = T("Податоци од тикетот");
        // Messages already on screen get the new language and are rebound, so a language switch
        // takes effect without refetching.
        if (_displayedDetail is not null)
        {
            foreach (var message in _displayedDetail.Messages) message.Language = language;
            MessagesList.ItemsSource = _displayedDetail.Messages;
        }
    }

    string T(string text) => KindergartenService.Translate(text, _language);
    async void Refresh_Click(object sender, RoutedEventArgs e) => await LoadAsync();

    async Task LoadAsync()
    {
        if (_busy || _service is null) return;
        SetBusy(true);
        try
        {
            TicketsList.ItemsSource = await _service.ListAsync(_contextOnly);
            Status.IsOpen = false;
        }
        catch (Exception ex) { EditConflictPresentation.ClearSelection(this, ex); ShowStatus(ex.Message, true); }
        finally { SetBusy(false); }
    }

    async void TicketsList_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
        // Cleared before the fetch so the previous ticket is not shown while the new one loads;
        // the null detail also makes PollAsync skip until ShowTicketAsync sets it.
        _displayedDetail = null;
        DetailHeading.Text = DetailMeta.Text = SnapshotText.Text = string.Empty;
        MessagesList.ItemsSource = null;
        if (_service is null || TicketsList.SelectedItem is not FeedbackTicket selected) return;
        TicketEditor.IsExpanded = true;
        await ShowTicketAsync(selected);
    }

    async Task ShowTicketAsync(FeedbackTicket selected)
    {
        if (_service is null) return;
        try
        {
            var detail = await _service.GetAsync(selected.Id);
            // A fast second selection can finish first; this check discards the slower, stale
            // result.
            if (detail is null || !IsLoaded || TicketsList.SelectedItem is not FeedbackTicket current || current.Id != selected.Id) return;
            DetailHeading.Text = detail.Ticket.Title;
            DetailMeta.Text = $"{T("Статус")}: {detail.Ticket.Status} · {T("Приоритет")}: {detail.Ticket.Priority} · {detail.Ticket.CreatedAt}\n{detail.Ticket.SenderName} · {detail.Ticket.ContextTitle}";
            foreach (var message in detail.Messages) message.Language = _language;
            _displayedDetail = detail;
            MessagesList.ItemsSource = detail.Messages;
            DispatcherQueue.TryEnqueue(DispatcherQueuePriority.Low, async () =>
            {
                if (!IsLoaded || TicketsList.SelectedItem is not FeedbackTicket latest || latest.Id != selected.Id || _displayedDetail != detail) return;
                try
                {
                    // After marking read, the list is set to null and then back to the same
                    // collection so it rebuilds its items from it; errors here are shown to the
                    // user.
                    await _service.MarkReadAsync(selected.Id, detail.Messages);
                    if (!IsLoaded || _displayedDetail != detail) return;
                    MessagesList.ItemsSource = null;
                    MessagesList.ItemsSource = detail.Messages;
                }
                catch (Exception ex)
                {
                    EditConflictPresentation.ClearSelection(this, ex);
                    ShowStatus(ex.Message, true);
                }
            });
            SnapshotText.Text =
                $"{T("Испраќач")}: {detail.Ticket.SenderSnapshot}\n\n" +
                $"{T("Систем")}: {detail.Ticket.SystemSnapshot}\n\n" +
                $"{T("Форма")}: {detail.Ticket.FormSnapshot}\n\n" +
                $"{T("Училиште")}: {detail.Ticket.CompanyName}\n{detail.Ticket.ContextRoute}";
        }
        catch (Exception ex) { EditConflictPresentation.ClearSelection(this, ex); ShowStatus(ex.Message, true); }
    }

    async void Submit_Click(object sender, RoutedEventArgs e)
    {
        if (_busy || _service is null) return;
        // Trimmed input is what gets sent, so text with only surrounding spaces is rejected by the
        // check below.
        var title = TicketTitleBox.Text.Trim();
        var description = TicketDescriptionBox.Text.Trim();
        if (string.IsNullOrWhiteSpace(title) || string.IsNullOrWhiteSpace(description))
        {
            ShowStatus(T("Внесете наслов и опис."), true);
            return;
        }
        SetBusy(true);
        try
        {
            // Type and priority are fixed here; _formSnapshot may be null when the page was opened
            // without form context.
            var id = await _service.CreateAsync(title, description, _formSnapshot, "feedback", "normal");
            TicketTitleBox.Text = TicketDescriptionBox.Text = string.Empty;
            // The list is reloaded so the new ticket appears; the returned id is echoed in the
            // success message.
            TicketsList.ItemsSource = await _service.ListAsync(_contextOnly);
            ShowStatus($"{T("Тикетот е испратен")}: #{id}", false);
        }
        catch (Exception ex) { EditConflictPresentation.ClearSelection(this, ex); ShowStatus(ex.Message, true); }
        finally { SetBusy(false); }
    }

    void SetBusy(bool busy)
    {
        _busy = busy;
        // Both buttons are disabled together, matching the _busy checks in LoadAsync and
        // Submit_Click.
        RefreshButton.IsEnabled = SubmitButton.IsEnabled = !busy;
        LoadingRing.IsActive = busy;
        LoadingRing.Visibility = busy ? Visibility.Visible : Visibility.Collapsed;
    }

    void ShowStatus(string text, bool error)
    {
        // The same InfoBar serves errors and confirmations; only its severity differs.
        Status.Severity = error ? InfoBarSeverity.Error : InfoBarSeverity.Success;
        Status.Message = text;
        Status.IsOpen = true;
    }
}
