/*
 * Builds the support page entirely in code and drives it from AlmanacFeedbackService. LoadAsync
 * fills _items with ListAsync, and RenderTickets turns them into list rows. Selecting a row runs
 * ShowAsync, which fetches that ticket's thread into _detail for RenderDetail to draw. Replies go
 * through ReplyAsync and new tickets through CreateAsync's dialog, and each refreshes the thread
 * or the list after the service call succeeds. Load, show and reply failures appear in the shared
 * _status bar, while failures while creating a ticket stay inside the dialog.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using TranslateX;

namespace Almanac;

/// <summary>
/// The dashboard's support section for the signed-in user: the user's tickets, one ticket's
/// thread with a reply box, and a new ticket. Reading a thread marks the support replies read and
/// raises UnreadRepliesChanged so the dashboard badge is refreshed.
/// </summary>
public sealed class SupportTicketsView : UserControl
{
    /// <summary>
    /// Source of every ticket operation the view performs: list, fetch one, mark read, reply and
    /// create.
    /// </summary>
    private readonly AlmanacFeedbackService _service;
    /// <summary>
    /// Replaced by ApplyLanguage and read whenever text is rendered, so row and thread text always
    /// follows the latest value.
    /// </summary>
    private LanguageX _language;
    private readonly TextBlock _heading = new() { Style = (Style)Application.Current.Resources["TitleTextBlockStyle"] };
    private readonly TextBlock _subtitle = new() { TextWrapping = TextWrapping.Wrap, Opacity = 0.8 };
    private readonly Button _back = new();
    private readonly Button _refresh = new();
    private readonly Button _new = new() { Style = (Style)Application.Current.Resources["AccentButtonStyle"] };
    private readonly InfoBar _status = new() { IsOpen = false };
    private readonly ListView _tickets = new() { SelectionMode = ListViewSelectionMode.Single, MinWidth = 280 };
    private readonly TextBlock _empty = new() { TextWrapping = TextWrapping.Wrap, Visibility = Visibility.Collapsed };
    private readonly TextBlock _detailHeading = new() { Style = (Style)Application.Current.Resources["SubtitleTextBlockStyle"], TextWrapping = TextWrapping.Wrap };
    private readonly TextBlock _detailMeta = new() { TextWrapping = TextWrapping.Wrap, Opacity = 0.8 };
    private readonly StackPanel _messages = new() { Spacing = 8 };
    private readonly TextBox _reply = new() { AcceptsReturn = true, TextWrapping = TextWrapping.Wrap, MinHeight = 80 };
    private readonly Button _send = new();
    /// <summary>
    /// Starts empty so RenderTickets can run from the constructor before anything has loaded.
    /// </summary>
    private IReadOnlyList<FeedbackTicket> _items = [];
    /// <summary>
    /// Null while no ticket is selected or while its fetch is in flight; RenderDetail disables the
    /// reply box and Send in that state.
    /// </summary>
    private FeedbackTicketDetail? _detail;
    /// <summary>
    /// Set while LoadAsync or ReplyAsync awaits the service; each of them, and CreateAsync, returns
    /// at once when it finds the flag set.
    /// </summary>
    private bool _busy;

    /// <summary>
    /// Raised only by the back button; the view does no navigation itself.
    /// </summary>
    public event EventHandler? BackRequested;
    public event EventHandler? UnreadRepliesChanged;

    public SupportTicketsView(AlmanacFeedbackService service, LanguageX language)
    {
        _service = service;
        _language = language;
        _back.Click += (_, _) => BackRequested?.Invoke(this, EventArgs.Empty);
        _refresh.Click += async (_, _) => await LoadAsync();
        _new.Click += async (_, _) => await CreateAsync();
        _send.Click += async (_, _) => await ReplyAsync();
        // Any selection change, including one to no selection, runs ShowAsync, which first blanks
        // the thread pane.
        _tickets.SelectionChanged += async (_, _) => await ShowAsync();
        // Header row: the back button and titles take the remaining width, and Refresh and New
        // ticket sit in an auto-sized column on the right.
        var header = new Grid { ColumnSpacing = 8 };
        header.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
        header.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Auto });
        var titles = new StackPanel { Spacing = 4, Children = { _back, _heading, _subtitle } };
        var commands = new StackPanel { Orientation = Orientation.Horizontal, Spacing = 8, VerticalAlignment = VerticalAlignment.Bottom, Children = { _refresh, _new } };
        Grid.SetColumn(commands, 1);
        header.Children.Add(titles);
        header.Children.Add(commands);
        // List and thread split the width one to two; for example, 916 pixels minus the 16-pixel
        // gap gives the list 300 and the thread 600, though the list's MinWidth of 280 can claim
        // more.
        var body = new Grid { ColumnSpacing = 16 };
        body.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
        body.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(2, GridUnitType.Star) });
        var list = new StackPanel { Spacing = 8, Children = { _empty, _tickets } };
        var thread = new ScrollViewer
        {
            Content = new StackPanel
            {
                Spacing = 8,
                Children = { _detailHeading, _detailMeta, _messages, _reply, _send }
            }
        };
        Grid.SetColumn(thread, 1);
        body.Children.Add(list);
        body.Children.Add(thread);
        // Header and status bar size to their content and the body takes the rest, so opening the
        // status bar pushes the body down.
        var root = new Grid { RowSpacing = 12 };
        root.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
        root.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
        root.RowDefinitions.Add(new RowDefinition { Height = new GridLength(1, GridUnitType.Star) });
        Grid.SetRow(_status, 1);
        Grid.SetRow(body, 2);
        root.Children.Add(header);
        root.Children.Add(_status);
        root.Children.Add(body);
        Content = root;
        // Loaded can fire again whenever the control re-enters the visual tree, and each time it
        // reloads the list.
        Loaded += async (_, _) => await LoadAsync();
        // Fills every label and draws the empty list and the thread placeholder before the first
        // load finishes.
        ApplyLanguage(language);
    }

    /// <summary>
    /// Passes both texts and the current language to SupportTicketText.Get, which returns the one
    /// to show.
    /// </summary>
    private string T(string mk, string en) => SupportTicketText.Get(_language, mk, en);

    public void ApplyLanguage(LanguageX language)
    {
        _language = language;
        // Only LanguageX.Arapski switches to right-to-left, and that mirrors alignments too, so
        // the user's own bubbles then sit on the left.
        FlowDirection = language == LanguageX.Arapski ? FlowDirection.RightToLeft : FlowDirection.LeftToRight;
        _heading.Text = LocalizationService.Get(language, "SupportTickets");
        _subtitle.Text = T("Прашања, проблеми и одговори од поддршката.", "Questions, issues and replies from support.");
        _back.Content = T("Назад кон прегледот", "Back to overview");
        _refresh.Content = T("Освежи", "Refresh");
        _new.Content = T("Нов тикет", "New ticket");
        _reply.PlaceholderText = T("Напиши дополнителна порака...", "Write an additional message...");
        _send.Content = T("Испрати", "Send");
        _empty.Text = T("Нема тикети. Креирајте нов тикет за да се обратите до поддршката.", "No tickets. Create a ticket to contact support.");
        // Row and thread text is composed at render time, so both panes are rebuilt rather than
        // relabelled.
        RenderTickets();
        RenderDetail();
    }

    private async Task LoadAsync()
    {
        // A refresh while another load or a reply is running is dropped, not queued.
        if (_busy) return;
        _busy = true;
        try
        {
            _items = await _service.ListAsync();
            // A successful load hides any earlier error or success message.
            _status.IsOpen = false;
            RenderTickets();
        }
        catch (Exception ex) { ShowStatus(PortalErrorLocalization.Message(ex, _language), true); }
        finally { _busy = false; }
    }

    private void RenderTickets()
    {
        // Read before Clear removes the rows, then restored below by ticket Id because every
        // rebuilt row is a new object.
        var selected = (_tickets.SelectedItem as ListViewItem)?.Tag as FeedbackTicket;
        _tickets.Items.Clear();
        foreach (var ticket in _items)
        {
            var item = new ListViewItem
            {
                Tag = ticket,
                Content = new StackPanel
                {
                    Spacing = 2,
                    Padding = new Thickness(0, 6, 0, 6),
                    Children =
                    {
                        new TextBlock { Text = ticket.ToString(), TextTrimming = TextTrimming.CharacterEllipsis },
                        new TextBlock { Text = SupportTicketText.State(_language, ticket.Status) + " · " + AlmanacValues.DisplayInstant(ticket.UpdatedAt, _language), Opacity = 0.8 },
                        new TextBlock { Text = ticket.LastMessage, Opacity = 0.7, TextTrimming = TextTrimming.CharacterEllipsis }
                    }
                }
            };
            _tickets.Items.Add(item);
            // Matching by Id keeps the selection even when ListAsync returns new ticket objects;
            // if the ticket is gone, nothing is selected.
            if (selected?.Id == ticket.Id) _tickets.SelectedItem = item;
        }
        // The hint shows only for an empty list, including before the first load.
        _empty.Visibility = _items.Count == 0 ? Visibility.Visible : Visibility.Collapsed;
    }

    private async Task ShowAsync()
    {
        // Clearing first disables the reply box and keeps the old thread from showing under a new
        // selection while the fetch runs.
        _detail = null;
        RenderDetail();
        // With no selected row the pane stays on its placeholder.
        if ((_tickets.SelectedItem as ListViewItem)?.Tag is not FeedbackTicket ticket) return;
        try
        {
            var detail = await _service.GetAsync(ticket.Id);
            // A reply for a ticket the user has already left is dropped.
            if ((_tickets.SelectedItem as ListViewItem)?.Tag is not FeedbackTicket current || current.Id != ticket.Id) return;
            // A null result, unlike an exception, gets its own message, and the pane keeps the
            // placeholder.
            if (detail is null) { ShowStatus(T("Тикетот не е достапен.", "The ticket is not available."), true); return; }
            _detail = detail;
            // Drawn before the read call so the thread appears without waiting for it, then drawn
            // again afterwards from the same message list.
            RenderDetail();
            await _service.MarkReadAsync(ticket.Id, detail.Messages);
            RenderDetail();
            // Reached only when MarkReadAsync succeeded; if it throws, the catch shows the error
            // and no event is raised.
            UnreadRepliesChanged?.Invoke(this, EventArgs.Empty);
        }
        catch (Exception ex) { ShowStatus(PortalErrorLocalization.Message(ex, _language), true); }
    }

    private void RenderDetail()
    {
        _messages.Children.Clear();
        _reply.IsEnabled = _send.IsEnabled = _detail is not null;
        if (_detail is null)
        {
            _detailHeading.Text = T("Изберете тикет", "Select a ticket");
            _detailMeta.Text = string.Empty;
            return;
        }
        var ticket = _detail.Ticket;
        _detailHeading.Text = ticket.Title;
        _detailMeta.Text = $"{T("Статус", "Status")}: {SupportTicketText.State(_language, ticket.Status)} · {T("Приоритет", "Priority")}: {SupportTicketText.State(_language, ticket.Priority)} · {AlmanacValues.DisplayInstant(ticket.CreatedAt, _language)}";
        foreach (var message in _detail.Messages)
        {
            // Set on each message before its Header, DisplayBody and ReadStatusText are read
            // below.
            message.Language = _language;
            _messages.Children.Add(new Border
            {
                Padding = new Thickness(12),
                CornerRadius = new CornerRadius(6),
                HorizontalAlignment = message.IsOwn ? HorizontalAlignment.Right : HorizontalAlignment.Left,
                Background = (Microsoft.UI.Xaml.Media.Brush)Application.Current.Resources["ControlFillColorSecondaryBrush"],
                Child = new StackPanel
                {
                    Spacing = 4,
                    Children =
                    {
                        new TextBlock { Text = message.Header, Opacity = 0.8 },
                        new TextBlock { Text = message.DisplayBody, TextWrapping = TextWrapping.Wrap, IsTextSelectionEnabled = true },
                        new TextBlock { Text = message.ReadStatusText, Opacity = 0.7 }
                    }
                }
            });
        }
    }

    private async Task ReplyAsync()
    {
        // Blank or whitespace-only text sends nothing; otherwise the trimmed text is sent.
        if (_busy || _detail is null || string.IsNullOrWhiteSpace(_reply.Text)) return;
        _busy = true;
        // Captured before any await so the refetch targets the ticket that was replied to, even if
        // the selection moves meanwhile.
        var id = _detail.Ticket.Id;
        try
        {
            await _service.ReplyAsync(id, _reply.Text.Trim());
            // Cleared only after the service accepts the reply, so a failed send keeps the typed
            // text.
            _reply.Text = string.Empty;
            // If the refetch returns null, the previous thread stays on screen without the new
            // message.
            _detail = await _service.GetAsync(id) ?? _detail;
            RenderDetail();
        }
        catch (Exception ex) { ShowStatus(PortalErrorLocalization.Message(ex, _language), true); }
        finally { _busy = false; }
    }

    private async Task CreateAsync()
    {
        // The flag is only checked here, not set, so the list can still refresh while the dialog
        // is open.
        if (_busy) return;
        var title = new TextBox { Header = T("Наслов", "Title"), MaxLength = 160 };
        var description = new TextBox { Header = T("Опис", "Description"), AcceptsReturn = true, TextWrapping = TextWrapping.Wrap, MinHeight = 120 };
        var category = new ComboBox { Header = T("Категорија", "Category"), HorizontalAlignment = HorizontalAlignment.Stretch };
        // Each tuple holds the value sent to the service and its two labels; the value travels in
        // the item's Tag.
        foreach (var (value, mk, en) in new[] { ("problem", "Проблем", "Problem"), ("question", "Прашање", "Question"), ("suggestion", "Предлог", "Suggestion") })
            category.Items.Add(new ComboBoxItem { Content = T(mk, en), Tag = value });
        category.SelectedIndex = 0;
        var priority = new ComboBox { Header = T("Приоритет", "Priority"), HorizontalAlignment = HorizontalAlignment.Stretch };
        // The first entry, normal, is preselected; its labels come from the same
        // SupportTicketText.State used for ticket status.
        foreach (var value in new[] { "normal", "low", "high" })
            priority.Items.Add(new ComboBoxItem { Content = SupportTicketText.State(_language, value), Tag = value });
        priority.SelectedIndex = 0;
        var error = new InfoBar { IsOpen = false, Severity = InfoBarSeverity.Warning };
        var dialog = new ContentDialog
        {
            XamlRoot = XamlRoot,
            RequestedTheme = ActualTheme,
            Title = T("Нов тикет", "New ticket"),
            Content = new StackPanel { Spacing = 10, MinWidth = 380, Children = { error, title, description, category, priority } },
            PrimaryButtonText = T("Испрати", "Send"),
            CloseButtonText = T("Откажи", "Cancel")
        };
        // Stays 0 unless CreateAsync succeeds; the button handler writes it and the code after
        // ShowAsync reads it.
        long created = 0;
        dialog.PrimaryButtonClick += async (_, args) =>
        {
            if (string.IsNullOrWhiteSpace(title.Text) || string.IsNullOrWhiteSpace(description.Text))
            {
                // Cancel keeps the dialog open with the typed text and the warning.
                args.Cancel = true;
                error.Message = T("Внесете наслов и опис.", "Enter a title and a description.");
                error.IsOpen = true;
                return;
            }
            // The deferral holds the dialog open until the service call finishes, so Cancel set
            // after the await still takes effect.
            var deferral = args.GetDeferral();
            try
            {
                created = await _service.CreateAsync(title.Text.Trim(), description.Text.Trim(), null,
                    (category.SelectedItem as ComboBoxItem)?.Tag as string ?? "problem",
                    (priority.SelectedItem as ComboBoxItem)?.Tag as string ?? "normal");
            }
            catch (Exception ex)
            {
                args.Cancel = true;
                error.Message = PortalErrorLocalization.Message(ex, _language);
                error.IsOpen = true;
            }
            finally { deferral.Complete(); }
        };
        // A cancelled dialog or a failed creation returns here with no reload.
        if (await dialog.ShowAsync() != ContentDialogResult.Primary || created == 0) return;
        await LoadAsync();
        // Shown after LoadAsync because a successful load closes the status bar; if the load
        // failed, this message replaces its error.
        ShowStatus($"{T("Тикетот е испратен", "The ticket was sent")}: #{created}", false);
    }

    private void ShowStatus(string text, bool error)
    {
        // Errors use the Error severity, and every other message uses Success.
        _status.Severity = error ? InfoBarSeverity.Error : InfoBarSeverity.Success;
        _status.Message = text;
        _status.IsOpen = true;
    }
}
