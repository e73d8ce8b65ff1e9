/*
 * Builds a popover editor around a caller-supplied form, with a title row, a vertically scrolling
 * form row and a Save/Cancel button row, all sized to the window's root. Save clicks and the
 * form's Enter handling go through one guarded save path that awaits the supplied delegate. The
 * busy delegate both blocks saving and cancels closing. ShowAsync opens the flyout over the root
 * content and completes only once it has closed, so a caller awaiting it resumes after dismissal.
 */
using System;
using System.Threading.Tasks;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Controls.Primitives;
using Microsoft.UI.Xaml.Input;
using Microsoft.UI.Xaml.Media;

namespace Almanac;

/// <summary>A reusable editor popover shown over its owning view. Its
/// light-dismiss overlay keeps the controls behind it from being disturbed.</summary>
sealed class RecordEditorFlyout
{
    readonly Flyout _flyout;
    readonly FrameworkElement _anchor;
    internal Button SaveButton { get; }
    internal Button CancelButton { get; }
    const double PresenterPadding = 18;

    internal RecordEditorFlyout(XamlRoot root, ElementTheme theme, string title,
        FrameworkElement form, string primary, string cancel,
        Func<RecordEditorFlyout, Task> save, Func<bool> busy, bool compactHeader = false,
        double preferredWidth = 360)
    {
        _anchor = (FrameworkElement)root.Content;
        // Width is the preferred width, capped by the root width less 64, but never under 220.
        // With a 300 px root and 360 preferred, the result is Min(360, Max(220, 236)) = 236. With
        // a 200 px root it stays at 220.
        var panelWidth = Math.Min(preferredWidth, Math.Max(220, root.Size.Width - 64));
        // The height floor is 180. The scroller below takes this height less 110, clamped to
        // 100–480, leaving room for the title and buttons. For example, a 500 px panel gives a 390
        // px scroller.
        var panelHeight = Math.Max(180, root.Size.Height - 64);
        // Only lowers the form's MinWidth so it fits inside the panel's side padding. A smaller
        // existing value is kept.
        form.MinWidth = Math.Min(form.MinWidth, panelWidth - 30);
        var panel = new Grid
        {
            Width = panelWidth, MaxHeight = panelHeight, RowSpacing = 10, RequestedTheme = theme,
            VerticalAlignment = VerticalAlignment.Top
        };
        panel.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
        panel.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
        panel.RowDefinitions.Add(new RowDefinition { Height = GridLength.Auto });
        panel.Children.Add(new TextBlock
        {
            Text = title, FontSize = 20, FontWeight = Microsoft.UI.Text.FontWeights.SemiBold,
            TextWrapping = TextWrapping.Wrap
        });
        var panelAccessibility = new Windows.UI.ViewManagement.AccessibilitySettings();
        // The custom focus visual is applied only outside high contrast, and only when the accent
        // resource resolves to a Brush. Otherwise the system focus visuals stay.
        if (!panelAccessibility.HighContrast && Application.Current.Resources[
            "AccentTextFillColorPrimaryBrush"] is Brush focusBrush)
        {
            panel.GettingFocus += (_, args) =>
            {
                // The control acquiring focus carries a non-color indication of
                // which editor has keyboard ownership.
                if (args.NewFocusedElement is not Control control) return;
                control.FocusVisualPrimaryBrush = focusBrush;
                control.FocusVisualPrimaryThickness = new Thickness(2);
                control.FocusVisualMargin = new Thickness(-2);
            };
        }

        // The flyout's presenter has an 18 px padding on every side. Reserve
        // its width so scrolling content can still align against the
        // presenter's inner edge without expanding the logical panel.
        var scroller = new ScrollViewer
        {
            Content = new Border { Child = form, Padding = new Thickness(5, compactHeader ? 0 : 5, 5, 5) },
            MaxHeight = Math.Min(480, Math.Max(100, panelHeight - 110)),
            Padding = new Thickness(0, 0, PresenterPadding, 0),
            VerticalAlignment = VerticalAlignment.Top,
            VerticalScrollBarVisibility = ScrollBarVisibility.Auto,
            HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled,
            HorizontalScrollMode = ScrollMode.Disabled
        };
        Grid.SetRow(scroller, 1);
        panel.Children.Add(scroller);

        var buttons = new Grid { ColumnSpacing = 8 };
        buttons.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
        buttons.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
        SaveButton = new Button { Content = primary, HorizontalAlignment = HorizontalAlignment.Stretch };
        CancelButton = new Button { Content = cancel, HorizontalAlignment = HorizontalAlignment.Stretch };
        // With an empty primary label, Save is collapsed, and SaveNowAsync then does nothing, so
        // Enter cannot save either.
        if (string.IsNullOrEmpty(primary)) SaveButton.Visibility = Visibility.Collapsed;
        buttons.Children.Add(SaveButton);
        Grid.SetColumn(CancelButton, 1);
        buttons.Children.Add(CancelButton);
        Grid.SetRow(buttons, 2);
        panel.Children.Add(buttons);

        _flyout = new Flyout { Content = panel, Placement = FlyoutPlacementMode.Bottom,
            LightDismissOverlayMode = LightDismissOverlayMode.On };
        // The presenter's MaxWidth is panelWidth plus 18 px padding on each side plus 4. For a 360
        // px panel that is 400.
        _flyout.FlyoutPresenterStyle = new Style(typeof(FlyoutPresenter))
        {
            Setters =
            {
                // Cap the presenter at panel + padding so its internal scroll
                // viewport has the computed size.
                new Setter(FrameworkElement.MaxWidthProperty, panelWidth + 2 * PresenterPadding + 4),
                new Setter(FrameworkElement.MaxHeightProperty, panelHeight + 2 * PresenterPadding),
                new Setter(Control.PaddingProperty, new Thickness(PresenterPadding)),
                new Setter(Control.VerticalContentAlignmentProperty, VerticalAlignment.Top),
                new Setter(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Center),
                new Setter(ScrollViewer.HorizontalScrollBarVisibilityProperty, ScrollBarVisibility.Disabled)
            }
        };
        // Any close attempt, whether light dismiss, Cancel or Hide, is refused while busy() is
        // true, so the editor stays open during a save.
        _flyout.Closing += (_, args) => { if (busy()) args.Cancel = true; };

        async Task SaveNowAsync()
        {
            // The click and Enter paths share this check, so neither can start a save while one is
            // running or while Save is disabled or hidden.
            if (busy() || !SaveButton.IsEnabled || SaveButton.Visibility != Visibility.Visible) return;
            await save(this);
        }
        SaveButton.Click += async (_, _) => await SaveNowAsync();
        CancelButton.Click += (_, _) => Hide();
        // Enter handling inside the form is routed to the same guarded save and busy check.
        FormEnterNavigation.AttachEditor(form, SaveNowAsync, busy);
    }

    internal async Task ShowAsync()
    {
        // Continuations run asynchronously so code after the await does not execute inline inside
        // the Closed event.
        var completion = new TaskCompletionSource<bool>(TaskCreationOptions.RunContinuationsAsynchronously);
        EventHandler<object> handler = (_, _) => completion.TrySetResult(true);
        _flyout.Closed += handler;
        try
        {
            // Position is relative to the anchor: horizontally centred and one fifth of its height
            // down.
            _flyout.ShowAt(_anchor, new FlyoutShowOptions
            {
                Placement = FlyoutPlacementMode.Bottom,
                Position = new Windows.Foundation.Point(_anchor.ActualWidth / 2, _anchor.ActualHeight / 5)
            });
            // A Closing cancelled by busy() raises no Closed, so this await keeps waiting until a
            // later close succeeds.
            await completion.Task;
        }
        finally { _flyout.Closed -= handler; }
    }

    /// <summary>
    /// This is subject to the Closing guard, so it has no effect while busy.
    /// </summary>
    internal void Hide() => _flyout.Hide();
}
