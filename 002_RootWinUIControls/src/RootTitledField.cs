/*
 * A form field control that hosts any editor element. In inline-title mode it draws a title column
 * beside the editor inside a bordered frame, strips the editor's own border and background, and
 * copies the editor's font onto the title. Every dependency property change goes through one
 * Refresh, which rebuilds the layout from the current values. Left presses anywhere in the field,
 * except on buttons, move focus into the editor's text box and select its text. A flag records
 * whether focus is inside the field and drives a short fade of a focus ring and tint; the running
 * storyboard is kept so the next fade can replace it.
 */
using System;

using Microsoft.UI;
using Microsoft.UI.Dispatching;
using Microsoft.UI.Text;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Automation;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Controls.Primitives;
using Microsoft.UI.Xaml.Input;
using Microsoft.UI.Xaml.Media;
using Microsoft.UI.Xaml.Media.Animation;
using Windows.UI;

namespace Root.WinUI.Controls;

/// <summary>Form field with an optional inline title embedded in its border.</summary>
public sealed partial class RootTitledField
{
    /// <summary>
    /// All four properties share the Changed callback, so changing any one of them reruns the whole
    /// Refresh.
    /// </summary>
    public static readonly DependencyProperty TitleProperty =
        DependencyProperty.Register(nameof(Title), typeof(string), typeof(RootTitledField), new PropertyMetadata(string.Empty, Changed));
    public static readonly DependencyProperty TitleWidthProperty =
        DependencyProperty.Register(nameof(TitleWidth), typeof(double), typeof(RootTitledField), new PropertyMetadata(120d, Changed));
    public static readonly DependencyProperty EditorProperty =
        DependencyProperty.Register(nameof(Editor), typeof(UIElement), typeof(RootTitledField), new PropertyMetadata(null, Changed));
    public static readonly DependencyProperty UseInlineTitleProperty =
        DependencyProperty.Register(nameof(UseInlineTitle), typeof(bool), typeof(RootTitledField), new PropertyMetadata(false, Changed));

    public string Title { get => (string)GetValue(TitleProperty); set => SetValue(TitleProperty, value); }
    public double TitleWidth { get => (double)GetValue(TitleWidthProperty); set => SetValue(TitleWidthProperty, value); }
    public UIElement? Editor { get => (UIElement?)GetValue(EditorProperty); set => SetValue(EditorProperty, value); }
    public bool UseInlineTitle { get => (bool)GetValue(UseInlineTitleProperty); set => SetValue(UseInlineTitleProperty, value); }

    /// <summary>
    /// The editor that already has the Loaded handler attached, so repeated Refresh calls do not
    /// subscribe to the same instance twice.
    /// </summary>
    Control? _inlineEditor;
    /// <summary>
    /// The last computed focus state; RefreshFocus starts a new fade only when this value flips.
    /// </summary>
    bool _focusWithin;
    /// <summary>
    /// The fade in progress, if any; it is stopped before a replacement starts and when the control
    /// unloads.
    /// </summary>
    Storyboard? _focusStoryboard;

    public RootTitledField()
    {
        InitializeComponent();
        // The field itself never takes keyboard focus, so tabbing lands on the hosted editor.
        IsTabStop = false;
        GotFocus += (_, _) =>
        {
            // Captured before the refresh so text is selected only when focus first enters the
            // field, not when it moves between elements inside it.
            var was = _focusWithin;
            RefreshFocus();
            if (!was && _focusWithin) SelectContent();
        };
        // Deferred through the dispatcher so RefreshFocus reads the focused element after the
        // focus change has finished.
        LostFocus += (_, _) => DispatcherQueue.TryEnqueue(RefreshFocus);
        // Registered with handledEventsToo set to true, so presses that the inner TextBox marks as
        // handled still reach this handler.
        AddHandler(PointerPressedEvent, new PointerEventHandler(Field_PointerPressed), true);
        // Resets the focus visuals and flag so a reloaded control starts unfocused with no fade
        // running.
        Unloaded += (_, _) =>
        {
            _focusStoryboard?.Stop();
            _focusStoryboard = null;
            _focusWithin = false;
            FocusRing.Opacity = FocusTint.Opacity = 0;
        };
        Refresh();
    }

    static void Changed(DependencyObject sender, DependencyPropertyChangedEventArgs e) => ((RootTitledField)sender).Refresh();

    void Refresh()
    {
        // Skips updates that arrive before InitializeComponent has created the named elements.
        if (FieldFrame is null) return;
        TitleText.Text = Title;
        // A negative width is clamped to zero, so -20 becomes 0. With inline mode off, the column
        // collapses whatever TitleWidth holds.
        TitleColumn.Width = new GridLength(UseInlineTitle ? Math.Max(0, TitleWidth) : 0);
        TitlePanel.Visibility = UseInlineTitle ? Visibility.Visible : Visibility.Collapsed;
        FieldFrame.BorderThickness = new Thickness(UseInlineTitle ? 2 : 0);
        InlineSurface.Visibility = UseInlineTitle ? Visibility.Visible : Visibility.Collapsed;
        EditorPresenter.Content = Editor;

        // Only a Control is restyled and measured for fonts; any other UIElement is just placed in
        // the presenter.
        if (UseInlineTitle && Editor is Control editor)
        {
            editor.BorderThickness = new Thickness(0);
            editor.Background = new SolidColorBrush(Colors.Transparent);
            editor.Padding = new Thickness(10, 0, 12, 0);
            editor.VerticalContentAlignment = VerticalAlignment.Center;
            TitleText.FontSize = editor.FontSize;
            TitleText.FontFamily = editor.FontFamily;
            TitleText.FontWeight = editor.FontWeight;
            TitleText.FontStyle = editor.FontStyle;
            TitleText.CharacterSpacing = editor.CharacterSpacing;
            // Overriding these theme resource keys in the editor's own resources keeps it
            // transparent on pointer-over and focus as well as at rest.
            foreach (var key in new[]
            {
                "TextControlBackground", "TextControlBackgroundPointerOver",
                "TextControlBackgroundFocused", "TextControlBackgroundDisabled",
                "TextControlBorderBrush", "TextControlBorderBrushPointerOver",
                "TextControlBorderBrushFocused"
            })
                editor.Resources[key] = new SolidColorBrush(Colors.Transparent);

            // Gives the editor the title as its accessible name, because the title text is not
            // linked to it in any other way.
            AutomationProperties.SetName(editor, Title);
            if (!ReferenceEquals(_inlineEditor, editor))
            {
                _inlineEditor = editor;
                editor.Loaded += InlineEditor_Loaded;
            }
            // Loaded will not fire again for an editor that is already loaded, so alignment runs
            // here instead.
            if (editor.IsLoaded) AlignInput(editor);
        }
        RefreshFocus();
    }

    void InlineEditor_Loaded(object sender, RoutedEventArgs args)
    {
        // Rechecks the mode, because inline mode may have been turned off before the editor
        // loaded.
        if (UseInlineTitle && sender is Control editor)
            AlignInput(editor);
    }

    static void AlignInput(Control editor)
    {
        // Applying the template first makes the template's children available to the visual-tree
        // walks below.
        editor.ApplyTemplate();
        if (editor is TextBox input)
        {
            input.VerticalContentAlignment = VerticalAlignment.Center;
            AlignTextSurface(input);
        }
        else
        {
            AlignChildren(editor);
        }
    }

    /// <summary>
    /// Walks the tree depth first and stops descending at each TextBox; AlignTextSurface handles
    /// the inside of each one it finds.
    /// </summary>
    static void AlignChildren(DependencyObject parent)
    {
        var count = VisualTreeHelper.GetChildrenCount(parent);
        for (var i = 0; i < count; i++)
        {
            var child = VisualTreeHelper.GetChild(parent, i);
            if (child is TextBox input)
            {
                input.VerticalAlignment = VerticalAlignment.Stretch;
                input.VerticalContentAlignment = VerticalAlignment.Center;
                input.Padding = new Thickness(10, 0, 12, 0);
                AlignTextSurface(input);
            }
            else
            {
                AlignChildren(child);
            }
        }
    }

    static void AlignTextSurface(TextBox input)
    {
        input.ApplyTemplate();
        CenterContentElement(input);
    }

    /// <summary>
    /// Searches the TextBox template for its text scroller and its placeholder by part name and
    /// centers both vertically. Other children are searched recursively.
    /// </summary>
    static void CenterContentElement(DependencyObject parent)
    {
        var count = VisualTreeHelper.GetChildrenCount(parent);
        for (var i = 0; i < count; i++)
        {
            var child = VisualTreeHelper.GetChild(parent, i);
            if (child is ScrollViewer { Name: "ContentElement" } scrollViewer)
            {
                scrollViewer.VerticalAlignment = VerticalAlignment.Center;
                scrollViewer.VerticalContentAlignment = VerticalAlignment.Center;
            }
            else if (child is TextBlock { Name: "PlaceholderTextContentPresenter" } placeholder)
            {
                placeholder.VerticalAlignment = VerticalAlignment.Center;
            }
            else
            {
                CenterContentElement(child);
            }
        }
    }

    void Field_PointerPressed(object sender, PointerRoutedEventArgs args)
    {
        // Only left-button presses in inline mode redirect focus.
        if (!UseInlineTitle || !args.GetCurrentPoint(this).Properties.IsLeftButtonPressed)
            return;

        // Walks up from the element that was hit to this field. A press on any button along the
        // way is left to that button.
        for (DependencyObject? node = args.OriginalSource as DependencyObject;
             node is not null && !ReferenceEquals(node, this);
             node = VisualTreeHelper.GetParent(node))
        {
            if (node is ButtonBase) return;
        }
        FocusContent(FocusState.Pointer);
        // Marks the press handled so ancestors' ordinary handlers do not also process it.
        args.Handled = true;
    }

    public void FocusContent(FocusState focusState = FocusState.Programmatic)
    {
        // Does nothing if the editor is not a Control or is disabled. Otherwise it focuses the
        // first TextBox inside the editor, falling back to the editor itself.
        if (Editor is not Control editor || !editor.IsEnabled) return;
        editor.ApplyTemplate();
        var input = editor as TextBox ?? FindInput(editor);
        if (input is not null) input.Focus(focusState);
        else editor.Focus(focusState);
        SelectContent();
    }

    void SelectContent()
    {
        if (Editor is not Control editor) return;
        var input = editor as TextBox ?? FindInput(editor);
        if (input is null) return;
        input.SelectAll();
        // Clicking through to the input places its caret after this handler
        // returns. Select again once that pointer-driven caret placement has
        // happened; leave real keyboard navigation untouched.
        DispatcherQueue.TryEnqueue(() =>
        {
            // Selects again only if focus is still inside the input. If focus has left in the
            // meantime, the selection is not repeated.
            if (XamlRoot is not null && IsWithin(FocusManager.GetFocusedElement(XamlRoot) as DependencyObject, input))
                input.SelectAll();
        });
    }

    /// <summary>
    /// Depth-first search that returns the first TextBox found, or null if the subtree has none.
    /// </summary>
    static TextBox? FindInput(DependencyObject parent)
    {
        var count = VisualTreeHelper.GetChildrenCount(parent);
        for (var i = 0; i < count; i++)
        {
            var child = VisualTreeHelper.GetChild(parent, i);
            if (child is TextBox input) return input;
            if (FindInput(child) is { } nested) return nested;
        }
        return null;
    }

    void RefreshFocus()
    {
        // Focus counts only in inline mode, so turning the mode off fades the ring and tint out.
        var focused = UseInlineTitle
            && XamlRoot is not null
            && IsWithin(FocusManager.GetFocusedElement(XamlRoot) as DependencyObject, this);
        // An unchanged state starts no animation, so repeated GotFocus events do not restart the
        // fade.
        if (focused == _focusWithin) return;
        _focusWithin = focused;

        // Animate from the current values so rapid focus changes don't snap.
        var currentRing = FocusRing.Opacity;
        var currentTint = FocusTint.Opacity;
        // Stopping a storyboard returns the animated properties to their base values, so the
        // values read above are written back and the new fade starts from them.
        _focusStoryboard?.Stop();
        FocusRing.Opacity = currentRing;
        FocusTint.Opacity = currentTint;

        var storyboard = new Storyboard();
        void Fade(UIElement target, double from, double to)
        {
            var animation = new DoubleAnimation
            {
                From = from,
                To = to,
                Duration = new Duration(TimeSpan.FromMilliseconds(160)),
                EasingFunction = new CubicEase { EasingMode = EasingMode.EaseOut }
            };
            Storyboard.SetTarget(animation, target);
            Storyboard.SetTargetProperty(animation, "Opacity");
            storyboard.Children.Add(animation);
        }
        Fade(FocusRing, currentRing, focused ? 1 : 0);
        // Focus fades the ring to 1 and the tint to 0.07. Losing focus mid-fade with the ring at
        // 0.6 fades it from 0.6 to 0 over 160 ms.
        Fade(FocusTint, currentTint, focused ? 0.07 : 0);
        _focusStoryboard = storyboard;
        storyboard.Begin();
    }

    /// <summary>
    /// Follows visual parents up from child. It returns true if child is parent itself or any
    /// ancestor of it is, and false for a null child.
    /// </summary>
    static bool IsWithin(DependencyObject? child, DependencyObject parent)
    {
        for (var node = child; node is not null; node = VisualTreeHelper.GetParent(node))
        {
            if (ReferenceEquals(node, parent)) return true;
        }
        return false;
    }
}
