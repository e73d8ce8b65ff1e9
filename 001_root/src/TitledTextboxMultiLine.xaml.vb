' Shows an editable list of titled fields as one grid row per TitledTextboxLine in Items, with the
' rows built in code rather than from a template. Any change to the collection, or to TitleWidth,
' ContentAlignment or RowHeight, clears the panel and rebuilds every row. Row controls keep no
' state of their own beyond what they write back to their line. Text rows use a two-way binding to
' line.Text, while password rows copy the password into line.Text from their change event. Callers
' read values back through GetLine and GetText, which match each line's Tag.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
''' <summary>
''' Plain data holder for one row that raises no change notifications, so row controls read its
''' values when they are built, and edits flow back into Text from those controls.
''' </summary>
Public Class TitledTextboxLine
    Public Property Title As String
    Public Property Text As String
    Public Property Tag As Object
    Public Property IsPassword As Boolean
    Public Property ReadOnlyContent As Boolean

    Public Sub New(title As String, Optional text As String = "", Optional tag As Object = Nothing, Optional isPassword As Boolean = False, Optional readOnlyContent As Boolean = False)
        Me.Title = title
        Me.Text = text
        Me.Tag = tag
        Me.IsPassword = isPassword
        Me.ReadOnlyContent = readOnlyContent
    End Sub
End Class

Partial Public Class TitledTextboxMultiLine

    ''' <summary>
    ''' Re-raised from each text row's TextChanged with the TextBox as sender, whose Tag is its
    ''' TitledTextboxLine; password rows never raise it.
    ''' </summary>
    Public Event LineTextChanged As TextChangedEventHandler

    Public Sub New()
        InitializeComponent()
        ' Until this line runs RenderRows returns early, which covers layout properties set from
        ' XAML during InitializeComponent while Items is still Nothing.
        Items = New ObservableCollection(Of TitledTextboxLine)
        AddHandler Items.CollectionChanged, AddressOf Items_CollectionChanged
    End Sub

    Public Property Items As ObservableCollection(Of TitledTextboxLine)

    'Ширина секции с заголовком
    Public Shared ReadOnly TitleWidthProperty As DependencyProperty = DependencyProperty.Register("TitleWidth", GetType(GridLength), GetType(TitledTextboxMultiLine), New PropertyMetadata(New GridLength(170), AddressOf OnLayoutPropertyChanged))
    ''' <summary>
    ''' Width of the title column in every row, 170 device-independent pixels by default; any change
    ''' rebuilds all rows.
    ''' </summary>
    Public Property TitleWidth As GridLength
        Get
            Return CType(GetValue(TitleWidthProperty), GridLength)
        End Get
        Set
            SetValue(TitleWidthProperty, Value)
        End Set
    End Property

    ' --- Выравнивание текста в ячейке ----------------------------------------
    '
    '   По умолчанию Left. Для значений в таблице может быть Right (числа),
    '   Center и т. д. Применяется ко всем TextBox в списке.
    '
    Public Shared ReadOnly ContentAlignmentProperty As DependencyProperty =
        DependencyProperty.Register(
            "ContentAlignment", GetType(TextAlignment), GetType(TitledTextboxMultiLine),
            New PropertyMetadata(TextAlignment.Left, AddressOf OnLayoutPropertyChanged))

    ''' <summary>
    ''' Applied only to TextBox rows, because password rows are built without it.
    ''' </summary>
    Public Property ContentAlignment As TextAlignment
        Get
            Return GetValue(ContentAlignmentProperty)
        End Get
        Set
            SetValue(ContentAlignmentProperty, Value)
        End Set
    End Property

    ' --- Высота строки ------------------------------------------------
    Public Shared ReadOnly RowHeightProperty As DependencyProperty = DependencyProperty.Register("RowHeight", GetType(Double), GetType(TitledTextboxMultiLine), New PropertyMetadata(42.0, AddressOf OnLayoutPropertyChanged))
    ''' <summary>
    ''' Fixed height given to each row grid, 42 by default; each divider between rows adds 1 more.
    ''' </summary>
    Public Property RowHeight As Double
        Get
            Return CDbl(GetValue(RowHeightProperty))
        End Get
        Set
            SetValue(RowHeightProperty, Value)
        End Set
    End Property

    ''' <summary>
    ''' заполнение элементами списка
    ''' </summary>
    ''' <param name="lines"></param>
    Public Sub SetItems(ParamArray lines As TitledTextboxLine())
        ' Clear and each Add raise CollectionChanged separately, so loading n lines rebuilds the
        ' panel n + 1 times; calling with no lines just empties the list.
        Items.Clear()
        For Each line In lines
            Items.Add(line)
        Next
    End Sub

    ''' <summary>
    ''' Получение элемента списка по значению tag
    ''' </summary>
    ''' <param name="tag">любой объект значение которого равно Tag элемента списка</param>
    ''' <returns></returns>
    Public Function GetLine(tag As Object) As TitledTextboxLine
        ' Comparison uses Object.Equals, so when tags repeat the first matching line wins, and a
        ' Nothing argument matches the first line whose Tag is also Nothing.
        Return Items.FirstOrDefault(Function(line) Object.Equals(line.Tag, tag))
    End Function

    ''' <summary>
    ''' Получение совержимого управляющего элемента/поля по тегу элемента
    ''' </summary>
    ''' <param name="tag">любой объект значение которого равно Tag элемента списка</param>
    ''' <returns></returns>
    Public Function GetText(tag As Object) As String
        ' Returns an empty string both when no line has the tag and when the matching line's Text
        ' is Nothing.
        Return If(GetLine(tag)?.Text, String.Empty)
    End Function

    ''' <summary>
    ''' Перевод фокуса на первый элемент
    ''' </summary>
    Public Sub FocusFirst()
        ' The depth-first search stops at the first Control, which is the first row's input box,
        ' because row grids, title borders, text blocks and dividers are not Controls.
        Dim control = FindVisualChild(Of Control)(RowsPanel)
        control?.Focus()
    End Sub

    ''' <summary>
    ''' Shared callback for all three layout properties; each one simply triggers a full rebuild of
    ''' the rows.
    ''' </summary>
    Private Shared Sub OnLayoutPropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim control = TryCast(d, TitledTextboxMultiLine)
        control?.RenderRows()
    End Sub

    Private Sub Items_CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        RenderRows()
    End Sub

    Private Sub RenderRows()
        ' Guards against calls that arrive before the named panel or the collection exists.
        If RowsPanel Is Nothing OrElse Items Is Nothing Then Return

        RowsPanel.Children.Clear()

        ' A divider goes after every row except the last, so three lines give five children: row,
        ' divider, row, divider, row.
        For i = 0 To Items.Count - 1
            Dim line = Items(i)
            RowsPanel.Children.Add(CreateRow(line))

            If i < Items.Count - 1 Then
                RowsPanel.Children.Add(New Border() With {
                    .Height = 1,
                    .Margin = New Thickness(16, 0, 14, 0),
                    .Background = New SolidColorBrush(Color.FromArgb(46, 143, 181, 201)),
                    .IsHitTestVisible = False
                })
            End If
        Next
    End Sub

    Private Function CreateRow(line As TitledTextboxLine) As UIElement
        ' The row, its title border and its input box all carry the line in Tag, so any of them
        ' leads back to its data.
        Dim row As New Grid() With {.Height = RowHeight, .Tag = line}
        row.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = TitleWidth})
        row.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})

        ' A transparent background, rather than none, makes the whole title cell receive mouse
        ' clicks, not just the text.
        Dim titlePanel As New Border() With {
            .Background = Brushes.Transparent,
            .CornerRadius = New CornerRadius(14, 0, 0, 14),
            .Tag = line
        }
        AddHandler titlePanel.MouseLeftButtonDown, AddressOf TitleSurface_MouseLeftButtonDown
        Grid.SetColumn(titlePanel, 0)

        Dim titleBlock As New TextBlock() With {
            .Margin = New Thickness(16, 0, 10, 0),
            .VerticalAlignment = VerticalAlignment.Center,
            .Foreground = TryCast(Resources("LabelBrush"), Brush),
            .FontSize = 14,
            .FontWeight = FontWeights.SemiBold,
            .Text = line.Title,
            .TextTrimming = TextTrimming.CharacterEllipsis
        }
        titlePanel.Child = titleBlock
        row.Children.Add(titlePanel)
        ' PasswordBox.Password is not a dependency property and cannot be bound, so password rows
        ' get their own control and their own write-back path.
        If line.IsPassword Then
            row.Children.Add(CreatePasswordBox(line))
        Else
            row.Children.Add(CreateTextBox(line))
        End If

        ' A 1-pixel vertical line at the left edge of the input column; it is excluded from hit
        ' testing so it never takes clicks.
        Dim separator As New Border() With {
            .Margin = New Thickness(0, 7, 0, 7),
            .HorizontalAlignment = System.Windows.HorizontalAlignment.Left,
            .Width = 1,
            .Background = New SolidColorBrush(Color.FromArgb(46, 143, 181, 201)),
            .IsHitTestVisible = False
        }
        Grid.SetColumn(separator, 1)
        row.Children.Add(separator)
        Return row
    End Function

    Private Function CreateTextBox(line As TitledTextboxLine) As TextBox
        Dim box As New TextBox() With {
            .Margin = New Thickness(10, 0, 14, 0),
            .VerticalContentAlignment = VerticalAlignment.Center,
            .Background = Brushes.Transparent,
            .BorderThickness = New Thickness(0),
            .Foreground = TryCast(Resources("TextBrush"), Brush),
            .CaretBrush = New SolidColorBrush(Color.FromRgb(217, 238, 245)),
            .SelectionBrush = New SolidColorBrush(Color.FromRgb(44, 95, 122)),
            .SelectionOpacity = 0.45,
            .FontSize = 14,
            .TextAlignment = ContentAlignment,
            .IsReadOnly = line.ReadOnlyContent,
            .Tag = line
        }
        ' PropertyChanged as the trigger writes every keystroke into line.Text; the binding is set
        ' before the TextChanged handler is attached, so filling in the initial text does not
        ' raise LineTextChanged.
        box.SetBinding(TextBox.TextProperty, New Data.Binding("Text") With {
            .Source = line,
            .Mode = Data.BindingMode.TwoWay,
            .UpdateSourceTrigger = Data.UpdateSourceTrigger.PropertyChanged
        })
        AddHandler box.GotKeyboardFocus, AddressOf TextBox_GotKeyboardFocus
        AddHandler box.TextChanged, AddressOf TextBox_TextChanged
        Grid.SetColumn(box, 1)
        Return box
    End Function

    Private Function CreatePasswordBox(line As TitledTextboxLine) As PasswordBox
        ' PasswordBox has no read-only mode, so a read-only line disables the whole box; the
        ' initial password is assigned before PasswordChanged is attached, so it is not copied
        ' back.
        Dim box As New PasswordBox() With {
            .Margin = New Thickness(10, 0, 14, 0),
            .VerticalContentAlignment = VerticalAlignment.Center,
            .Background = Brushes.Transparent,
            .BorderThickness = New Thickness(0),
            .Foreground = TryCast(Resources("TextBrush"), Brush),
            .CaretBrush = New SolidColorBrush(Color.FromRgb(217, 238, 245)),
            .SelectionBrush = New SolidColorBrush(Color.FromRgb(44, 95, 122)),
            .SelectionOpacity = 0.45,
            .FontSize = 14,
            .Password = If(line.Text, String.Empty),
            .IsEnabled = Not line.ReadOnlyContent,
            .Tag = line
        }
        AddHandler box.GotKeyboardFocus, AddressOf PasswordBox_GotKeyboardFocus
        AddHandler box.PasswordChanged, AddressOf PasswordBox_PasswordChanged
        Grid.SetColumn(box, 1)
        Return box
    End Function

    Private Sub TitleSurface_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        ' Only title borders built by CreateRow carry a TitledTextboxLine tag; a border's parent
        ' is its row grid, whose first Control is the input box, and marking the event handled
        ' stops it bubbling further.
        If TypeOf DirectCast(sender, FrameworkElement).Tag IsNot TitledTextboxLine Then Return
        Dim control = FindVisualChild(Of Control)(TryCast(DirectCast(sender, FrameworkElement).Parent, Grid))
        control?.Focus()
        e.Handled = True
    End Sub

    Private Sub TextBox_GotKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs)
        ' Selecting everything on focus lets typing replace the whole value, whether focus came
        ' from a title click, FocusFirst or the keyboard.
        DirectCast(sender, TextBox).SelectAll()
    End Sub

    Private Sub PasswordBox_GotKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs)
        DirectCast(sender, PasswordBox).SelectAll()
    End Sub

    Private Sub TextBox_TextChanged(sender As Object, e As TextChangedEventArgs)
        RaiseEvent LineTextChanged(sender, e)
    End Sub

    Private Sub PasswordBox_PasswordChanged(sender As Object, e As RoutedEventArgs)
        Dim passwordBox = CType(sender, PasswordBox)
        Dim line = TryCast(passwordBox.Tag, TitledTextboxLine)
        ' Copies every change into the line, which is the only way GetText sees a password row's
        ' current value.
        If line IsNot Nothing Then line.Text = passwordBox.Password
    End Sub

    ''' <summary>
    ''' Returns the first descendant of type T in depth-first order, checking each child before that
    ''' child's own children, or Nothing when parent is Nothing or no match exists.
    ''' </summary>
    Private Shared Function FindVisualChild(Of T As DependencyObject)(parent As DependencyObject) As T
        If parent Is Nothing Then Return Nothing

        For i = 0 To VisualTreeHelper.GetChildrenCount(parent) - 1
            Dim child = VisualTreeHelper.GetChild(parent, i)
            Dim typedChild = TryCast(child, T)
            If typedChild IsNot Nothing Then Return typedChild

            Dim nestedChild = FindVisualChild(Of T)(child)
            If nestedChild IsNot Nothing Then Return nestedChild
        Next

        Return Nothing
    End Function

End Class
