' A WPF user control that shows a stack of rows, each with a fixed-width title column and a value
' column, built in code from TitledLabelLine objects. Any change to Items or to TitleWidth,
' ContentAlignment, RowHeight or ItemGap calls RenderRows, which throws away every row and
' rebuilds them all. A click on a clickable row copies that line's Tag onto the control's own Tag
' before raising the click events, so handlers read the control's Tag to find which line was hit.
' Every click also moves focus to FieldBorder; FieldBorder and RowsPanel come from the XAML
' markup.
Imports System.Collections.Specialized
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

''' <summary>
''' Vergleichbar mit TitledLabel:
''' Links ein durchgängiger Titel, rechts mehrere Zeilen mit Text-/Labelwerten.
''' Die Zeilen sind logisch eigenständig klickbar (wie VB6-Grid Rows).
''' </summary>
Public Class TitledLabelMultiLine

    Public Event TitleClick As MouseButtonEventHandler
    Public Event TitleDoubleClick As MouseButtonEventHandler
    Public Event LabelClick As MouseButtonEventHandler
    Public Event LabelDoubleClick As MouseButtonEventHandler
    Public Event FieldDoubleClick As MouseButtonEventHandler

    ''' <summary>
    ''' Rows are rebuilt only for changes to the collection created in New, because that is the only
    ''' instance the CollectionChanged handler is attached to.
    ''' </summary>
    Public Property Items As ObservableCollection(Of TitledLabelLine)

    ''' <summary>
    ''' Every row gets its own Grid with a first column of this width, so titles line up only
    ''' because all rows read the same value. The default is 170 device-independent pixels.
    ''' </summary>
    Public Shared ReadOnly TitleWidthProperty = DependencyProperty.Register(
        "TitleWidth",
        GetType(GridLength),
        GetType(TitledLabelMultiLine),
        New PropertyMetadata(New GridLength(170), AddressOf OnLayoutPropertyChanged))

    Public Property TitleWidth As GridLength
        Get
            Return GetValue(TitleWidthProperty)
        End Get
        Set(value As GridLength)
            SetValue(TitleWidthProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ContentAlignmentProperty = DependencyProperty.Register(
        "ContentAlignment",
        GetType(TextAlignment),
        GetType(TitledLabelMultiLine),
        New PropertyMetadata(TextAlignment.Left, AddressOf OnLayoutPropertyChanged))

    Public Property ContentAlignment As TextAlignment
        Get
            Return GetValue(ContentAlignmentProperty)
        End Get
        Set(value As TextAlignment)
            SetValue(ContentAlignmentProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Used as the fixed Height of each row Grid, so text taller than this is clipped rather than
    ''' growing the row.
    ''' </summary>
    Public Shared ReadOnly RowHeightProperty = DependencyProperty.Register(
        "RowHeight",
        GetType(Double),
        GetType(TitledLabelMultiLine),
        New PropertyMetadata(CDbl(30), AddressOf OnLayoutPropertyChanged))

    Public Property RowHeight As Double
        Get
            Return GetValue(RowHeightProperty)
        End Get
        Set(value As Double)
            SetValue(RowHeightProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Caption above the rows; hidden while empty.
    ''' </summary>
    Public Shared ReadOnly TitleProperty = DependencyProperty.Register(
        "Title",
        GetType(String),
        GetType(TitledLabelMultiLine),
        New PropertyMetadata(String.Empty))

    Public Property Title As String
        Get
            Return GetValue(TitleProperty)
        End Get
        Set(value As String)
            SetValue(TitleProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Marks the field as part of its window's form data; the control itself does not read it.
    ''' </summary>
    Public Shared ReadOnly IsFormDataProperty = DependencyProperty.Register(
        "IsFormData",
        GetType(Boolean),
        GetType(TitledLabelMultiLine),
        New PropertyMetadata(False))

    Public Property IsFormData As Boolean
        Get
            Return GetValue(IsFormDataProperty)
        End Get
        Set(value As Boolean)
            SetValue(IsFormDataProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Space between two rows, split around the divider.
    ''' </summary>
    Public Shared ReadOnly ItemGapProperty = DependencyProperty.Register(
        "ItemGap",
        GetType(Double),
        GetType(TitledLabelMultiLine),
        New PropertyMetadata(CDbl(0), AddressOf OnLayoutPropertyChanged))

    Public Property ItemGap As Double
        Get
            Return GetValue(ItemGapProperty)
        End Get
        Set(value As Double)
            SetValue(ItemGapProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Margin around the caption.
    ''' </summary>
    Public Shared ReadOnly MinMarginProperty = DependencyProperty.Register(
        "MinMargin",
        GetType(Thickness),
        GetType(TitledLabelMultiLine),
        New PropertyMetadata(New Thickness(0)))

    Public Property MinMargin As Thickness
        Get
            Return GetValue(MinMarginProperty)
        End Get
        Set(value As Thickness)
            SetValue(MinMarginProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Margin around the rows.
    ''' </summary>
    Public Shared ReadOnly MaxMarginProperty = DependencyProperty.Register(
        "MaxMargin",
        GetType(Thickness),
        GetType(TitledLabelMultiLine),
        New PropertyMetadata(New Thickness(0)))

    Public Property MaxMargin As Thickness
        Get
            Return GetValue(MaxMarginProperty)
        End Get
        Set(value As Thickness)
            SetValue(MaxMarginProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' InitializeComponent runs first so RowsPanel exists. Items is still Nothing while it runs, so
    ''' any layout callback fired during markup loading returns at RenderRows' guard.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        Items = New ObservableCollection(Of TitledLabelLine)
        AddHandler Items.CollectionChanged, AddressOf Items_CollectionChanged
    End Sub

    ''' <summary>
    ''' Clear and each Add raise CollectionChanged separately, so passing three lines rebuilds the
    ''' rows four times. Calling it with no lines leaves the control empty.
    ''' </summary>
    Public Sub SetItems(ParamArray lines As TitledLabelLine())
        Items.Clear()
        For Each line In lines
            Items.Add(line)
        Next
    End Sub

    ''' <summary>
    ''' Shared callback for all layout properties; it rebuilds only when the sender is this control
    ''' type.
    ''' </summary>
    Private Shared Sub OnLayoutPropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        TryCast(d, TitledLabelMultiLine)?.RenderRows()
    End Sub

    Private Sub Items_CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        RenderRows()
    End Sub

    ''' <summary>
    ''' Full rebuild rather than an incremental update, so the cost grows with the row count on
    ''' every single change.
    ''' </summary>
    Private Sub RenderRows()

        If RowsPanel Is Nothing OrElse Items Is Nothing Then Exit Sub

        RowsPanel.Children.Clear()

        ' Dividers go only between rows: three items give row, divider, row, divider, row, which
        ' is five children.
        For i As Integer = 0 To Items.Count - 1
            RowsPanel.Children.Add(CreateRow(Items(i)))
            If i < Items.Count - 1 Then
                ' The gap is split evenly around a 1-pixel line. For example, ItemGap 10 gives 5
                ' above and 5 below, so neighbouring rows sit 11 pixels apart. The divider ignores
                ' hit testing, so it never takes a click.
                RowsPanel.Children.Add(New Border() With {
                    .Height = 1,
                    .Margin = New Thickness(16, ItemGap / 2, 14, ItemGap / 2),
                    .Background = New SolidColorBrush(Color.FromArgb(46, 143, 181, 201)),
                    .IsHitTestVisible = False
                })
            End If
        Next

    End Sub

    ''' <summary>
    ''' The line is stored in the Tag of the row and of both click surfaces; the click handlers get
    ''' it back from the sender's Tag. Brushes are looked up by resource key, and a key that is not
    ''' found gives a Nothing foreground.
    ''' </summary>
    Private Function CreateRow(line As TitledLabelLine) As UIElement

        ' Only the cursor reflects IsClickable here. Non-clickable rows still get handlers, which
        ' return early.
        Dim row As New Grid With {
            .Height = RowHeight,
            .Tag = line,
            .Cursor = If(line.IsClickable, Cursors.Hand, Cursors.Arrow)
        }

        row.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = TitleWidth})
        row.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})

        ' The transparent background makes the whole title cell take clicks, not just the glyphs
        ' of the text.
        Dim titleSurface As New Border With {
            .Background = Brushes.Transparent,
            .CornerRadius = New CornerRadius(14, 0, 0, 14),
            .Tag = line
        }
        AddHandler titleSurface.MouseLeftButtonDown, AddressOf TitleSurface_MouseLeftButtonDown
        Grid.SetColumn(titleSurface, 0)

        Dim titleText As New TextBlock With {
            .Margin = New Thickness(16, 0, 10, 0),
            .VerticalAlignment = VerticalAlignment.Center,
            .Foreground = TryCast(TryFindResource("LabelBrush"), Brush),
            .FontSize = 14,
            .FontWeight = FontWeights.SemiBold,
            .Text = line.Title,
            .TextTrimming = TextTrimming.CharacterEllipsis
        }
        titleSurface.Child = titleText
        row.Children.Add(titleSurface)

        Dim valueSurface As New TextBlock With {
            .Margin = New Thickness(10, 0, 14, 0),
            .VerticalAlignment = VerticalAlignment.Center,
            .Foreground = TryCast(TryFindResource("TextBrush"), Brush),
            .FontSize = 14,
            .Text = line.Text,
            .TextAlignment = ContentAlignment,
            .TextTrimming = TextTrimming.CharacterEllipsis,
            .Tag = line
        }
        AddHandler valueSurface.MouseLeftButtonDown, AddressOf LabelSurface_MouseLeftButtonDown
        Grid.SetColumn(valueSurface, 1)
        row.Children.Add(valueSurface)

        ' A 1-pixel vertical line at the left edge of the value column, inset 5 pixels top and
        ' bottom. It ignores hit testing, so clicks reach the value text underneath.
        Dim separator = New Border() With {
            .Margin = New Thickness(0, 5, 0, 5),
            .HorizontalAlignment = HorizontalAlignment.Left,
            .Width = 1,
            .Background = New SolidColorBrush(Color.FromArgb(46, 143, 181, 201)),
            .IsHitTestVisible = False
        }

        Grid.SetColumn(separator, 1)
        row.Children.Add(separator)

        Return row

    End Function

    ''' <summary>
    ''' Raises FieldDoubleClick with no line lookup, so the control's Tag keeps whatever the last
    ''' row click set.
    ''' </summary>
    Private Sub FieldBorder_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        FocusField()
        If e.ClickCount = 2 Then RaiseEvent FieldDoubleClick(Me, e)
    End Sub

    ''' <summary>
    ''' Focus moves even for non-clickable lines, because the check comes after FocusField. Such
    ''' presses are not marked handled, so they keep bubbling.
    ''' </summary>
    Private Sub TitleSurface_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        FocusField()
        Dim line = TryCast(CType(sender, FrameworkElement).Tag, TitledLabelLine)
        If line Is Nothing OrElse Not line.IsClickable Then Return
        Tag = line.Tag
        ' The first press of a double click already raised TitleClick with ClickCount 1. The
        ' second press then raises TitleDoubleClick and then FieldDoubleClick.
        If e.ClickCount = 2 Then
            RaiseEvent TitleDoubleClick(Me, e)
            RaiseEvent FieldDoubleClick(Me, e)
        Else
            RaiseEvent TitleClick(Me, e)
        End If
        ' Stops the press from bubbling to ancestors, so no outer handler sees the same click a
        ' second time.
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Mirrors the title handler for the value column, raising the Label events instead.
    ''' </summary>
    Private Sub LabelSurface_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        FocusField()
        Dim line = TryCast(CType(sender, FrameworkElement).Tag, TitledLabelLine)
        If line Is Nothing OrElse Not line.IsClickable Then Return
        Tag = line.Tag
        If e.ClickCount = 2 Then
            RaiseEvent LabelDoubleClick(Me, e)
            RaiseEvent FieldDoubleClick(Me, e)
        Else
            RaiseEvent LabelClick(Me, e)
        End If
        e.Handled = True
    End Sub

    Public Sub FocusContent()
        FocusField()
    End Sub

    ''' <summary>
    ''' Sets logical focus within the focus scope and keyboard focus at once. It then repeats the
    ''' keyboard focus at Input priority, so focus is applied again after the current mouse event
    ''' has finished processing.
    ''' </summary>
    Private Sub FocusField()
        FocusManager.SetFocusedElement(Me, FieldBorder)
        Keyboard.Focus(FieldBorder)
        FieldBorder.Focus()
        Dispatcher.BeginInvoke(Sub()
                                   Keyboard.Focus(FieldBorder)
                                   FieldBorder.Focus()
                               End Sub, System.Windows.Threading.DispatcherPriority.Input)
    End Sub

End Class

''' <summary>
''' Plain data holder whose properties raise no change notifications. Rows copy Title, Text and
''' IsClickable when they are built, so editing a line after adding it changes nothing until the
''' rows are rebuilt. IsClickable defaults to True.
''' </summary>
Public Class TitledLabelLine
    Public Sub New(title As String, text As String, Optional tag As Object = Nothing, Optional isClickable As Boolean = True)
        Me.Title = title
        Me.Text = text
        Me.Tag = tag
        Me.IsClickable = isClickable
    End Sub

    Public Property Title As String
    Public Property Text As String
    Public Property Tag As Object
    Public Property IsClickable As Boolean
End Class
