' Wraps a combo box with a caption and a text block that shows the current choice, and exposes the
' combo's data as dependency properties a host can bind. A pick in the combo box is copied into
' SelectedItem. Each SelectedItem change rebuilds the display string through ResolveSelectionText,
' which is written both to SelectionText and to the text block. SelectedIndex flows the other way:
' it is pushed into the combo box, whose SelectionChanged then updates SelectedItem.
' ContentComboBox and SelectionTextBlock must exist first, so InitializeComponent runs before the
' handler is attached or any text is written.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Partial Public Class TitledDropdown
    Inherits UserControl

    Public Shared ReadOnly UseAlmanacThemeProperty As DependencyProperty = DependencyProperty.Register(
        "UseAlmanacTheme",
        GetType(Boolean),
        GetType(TitledDropdown),
        New PropertyMetadata(False))

    Public Shared ReadOnly TitleProperty As DependencyProperty = DependencyProperty.Register(
        "Title",
        GetType(String),
        GetType(TitledDropdown),
        New PropertyMetadata(String.Empty))

    ''' <summary>
    ''' Defaults to a fixed 170-pixel GridLength rather than Auto or star sizing, so captions share
    ''' one width unless a host sets another.
    ''' </summary>
    Public Shared ReadOnly TitleWidthProperty As DependencyProperty = DependencyProperty.Register(
        "TitleWidth",
        GetType(GridLength),
        GetType(TitledDropdown),
        New PropertyMetadata(New GridLength(170.0R)))

    Public Shared ReadOnly ItemsSourceProperty As DependencyProperty = DependencyProperty.Register(
        "ItemsSource",
        GetType(System.Collections.IEnumerable),
        GetType(TitledDropdown),
        New PropertyMetadata(Nothing))

    ''' <summary>
    ''' Binds two-way by default, so a binding written without a Mode sends the combo's pick back to
    ''' its source. The callback refreshes the display text on every change.
    ''' </summary>
    Public Shared ReadOnly SelectedItemProperty As DependencyProperty = DependencyProperty.Register(
        "SelectedItem",
        GetType(Object),
        GetType(TitledDropdown),
        New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnSelectedItemChanged))

    ''' <summary>
    ''' A new path re-resolves the text of the current item at once, so the display follows without
    ''' a new selection.
    ''' </summary>
    Public Shared ReadOnly DisplayMemberPathProperty As DependencyProperty = DependencyProperty.Register(
        "DisplayMemberPath",
        GetType(String),
        GetType(TitledDropdown),
        New PropertyMetadata(String.Empty, AddressOf OnDisplayMemberPathChanged))

    Public Shared ReadOnly SelectedValuePathProperty As DependencyProperty = DependencyProperty.Register(
        "SelectedValuePath",
        GetType(String),
        GetType(TitledDropdown),
        New PropertyMetadata(String.Empty))

    Public Shared ReadOnly IsDropdownEnabledProperty As DependencyProperty = DependencyProperty.Register(
        "IsDropdownEnabled",
        GetType(Boolean),
        GetType(TitledDropdown),
        New PropertyMetadata(True))

    ''' <summary>
    ''' Holds the resolved display string. Its callback also copies any value a host sets straight
    ''' into the text block.
    ''' </summary>
    Public Shared ReadOnly SelectionTextProperty As DependencyProperty = DependencyProperty.Register(
        "SelectionText",
        GetType(String),
        GetType(TitledDropdown),
        New PropertyMetadata(String.Empty, AddressOf OnSelectionTextChanged))

    ''' <summary>
    ''' Hint shown while nothing is selected.
    ''' </summary>
    Public Shared ReadOnly PlaceholderProperty As DependencyProperty = DependencyProperty.Register(
        NameOf(Placeholder),
        GetType(String),
        GetType(TitledDropdown),
        New PropertyMetadata(String.Empty))

    ''' <summary>
    ''' Marks the field as part of its window's form data; the control itself does not read it.
    ''' </summary>
    Public Shared ReadOnly IsFormDataProperty As DependencyProperty = DependencyProperty.Register(
        NameOf(IsFormData),
        GetType(Boolean),
        GetType(TitledDropdown),
        New PropertyMetadata(False))

    ''' <summary>
    ''' Margin around the caption.
    ''' </summary>
    Public Shared ReadOnly MinMarginProperty As DependencyProperty = DependencyProperty.Register(
        NameOf(MinMargin),
        GetType(Thickness),
        GetType(TitledDropdown),
        New PropertyMetadata(New Thickness(0)))

    ''' <summary>
    ''' Margin around the value.
    ''' </summary>
    Public Shared ReadOnly MaxMarginProperty As DependencyProperty = DependencyProperty.Register(
        NameOf(MaxMargin),
        GetType(Thickness),
        GetType(TitledDropdown),
        New PropertyMetadata(New Thickness(0)))

    ''' <summary>
    ''' Where the items come from ("Custom": the host sets ItemsSource); the control itself does not read it.
    ''' </summary>
    Public Shared ReadOnly DataTypeProperty As DependencyProperty = DependencyProperty.Register(
        NameOf(DataType),
        GetType(String),
        GetType(TitledDropdown),
        New PropertyMetadata(String.Empty))

    ''' <summary>
    ''' Item list given as text by the host; the control itself does not read it.
    ''' </summary>
    Public Shared ReadOnly ItemsProperty As DependencyProperty = DependencyProperty.Register(
        NameOf(Items),
        GetType(String),
        GetType(TitledDropdown),
        New PropertyMetadata(String.Empty))

    ''' <summary>
    ''' Index of the selected item, passed to the list.
    ''' </summary>
    Public Shared ReadOnly SelectedIndexProperty As DependencyProperty = DependencyProperty.Register(
        NameOf(SelectedIndex),
        GetType(Integer),
        GetType(TitledDropdown),
        New PropertyMetadata(-1, AddressOf OnSelectedIndexChanged))

    Public Property UseAlmanacTheme As Boolean
        Get
            Return CBool(GetValue(UseAlmanacThemeProperty))
        End Get
        Set(value As Boolean)
            SetValue(UseAlmanacThemeProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' InitializeComponent creates ContentComboBox, so the handler can only be attached after it.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        AddHandler Me.ContentComboBox.SelectionChanged, AddressOf ContentComboBox_SelectionChanged
        ' SelectedItem starts as Nothing, so this writes an empty string to the text block.
        UpdateSelectionText()
    End Sub

    Public Property Title As String
        Get
            Return CStr(GetValue(TitleProperty))
        End Get
        Set(value As String)
            SetValue(TitleProperty, value)
        End Set
    End Property

    Public Property TitleWidth As GridLength
        Get
            Return CType(GetValue(TitleWidthProperty), GridLength)
        End Get
        Set(value As GridLength)
            SetValue(TitleWidthProperty, value)
        End Set
    End Property

    Public Property ItemsSource As System.Collections.IEnumerable
        Get
            Return CType(GetValue(ItemsSourceProperty), System.Collections.IEnumerable)
        End Get
        Set(value As System.Collections.IEnumerable)
            SetValue(ItemsSourceProperty, value)
        End Set
    End Property

    Public Property SelectedItem As Object
        Get
            Return GetValue(SelectedItemProperty)
        End Get
        Set(value As Object)
            SetValue(SelectedItemProperty, value)
        End Set
    End Property

    Public Property DisplayMemberPath As String
        Get
            Return CStr(GetValue(DisplayMemberPathProperty))
        End Get
        Set(value As String)
            SetValue(DisplayMemberPathProperty, value)
        End Set
    End Property

    Public Property SelectedValuePath As String
        Get
            Return CStr(GetValue(SelectedValuePathProperty))
        End Get
        Set(value As String)
            SetValue(SelectedValuePathProperty, value)
        End Set
    End Property

    Public Property IsDropdownEnabled As Boolean
        Get
            Return CBool(GetValue(IsDropdownEnabledProperty))
        End Get
        Set(value As Boolean)
            SetValue(IsDropdownEnabledProperty, value)
        End Set
    End Property

    Public Property SelectionText As String
        Get
            Return CStr(GetValue(SelectionTextProperty))
        End Get
        Set(value As String)
            SetValue(SelectionTextProperty, value)
        End Set
    End Property

    Public Property DataType As String
        Get
            Return CStr(GetValue(DataTypeProperty))
        End Get
        Set(value As String)
            SetValue(DataTypeProperty, value)
        End Set
    End Property

    Public Property Items As String
        Get
            Return CStr(GetValue(ItemsProperty))
        End Get
        Set(value As String)
            SetValue(ItemsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Returns the last value set on this control; a pick made in the combo box updates
    ''' SelectedItem but not this property.
    ''' </summary>
    Public Property SelectedIndex As Integer
        Get
            Return CInt(GetValue(SelectedIndexProperty))
        End Get
        Set(value As Integer)
            SetValue(SelectedIndexProperty, value)
        End Set
    End Property

    Public Property Placeholder As String
        Get
            Return CStr(GetValue(PlaceholderProperty))
        End Get
        Set(value As String)
            SetValue(PlaceholderProperty, value)
        End Set
    End Property

    Public Property IsFormData As Boolean
        Get
            Return CBool(GetValue(IsFormDataProperty))
        End Get
        Set(value As Boolean)
            SetValue(IsFormDataProperty, value)
        End Set
    End Property

    Public Property MinMargin As Thickness
        Get
            Return CType(GetValue(MinMarginProperty), Thickness)
        End Get
        Set(value As Thickness)
            SetValue(MinMarginProperty, value)
        End Set
    End Property

    Public Property MaxMargin As Thickness
        Get
            Return CType(GetValue(MaxMarginProperty), Thickness)
        End Get
        Set(value As Thickness)
            SetValue(MaxMarginProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Gives callers the inner combo box for settings this control does not mirror as its own
    ''' properties.
    ''' </summary>
    Public ReadOnly Property ComboBox As System.Windows.Controls.ComboBox
        Get
            Return Me.ContentComboBox
        End Get
    End Property

    ''' <summary>
    ''' The Boolean result of Focus is ignored, so callers cannot tell whether focus actually moved.
    ''' </summary>
    Public Sub FocusDropdown()
        Me.ContentComboBox.Focus()
    End Sub

    ''' <summary>
    ''' Makes a click on the caption act like a click on the list: focus moves to the combo box and
    ''' its drop-down opens.
    ''' </summary>
    Private Sub TitlePanel_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        FocusDropdown()
        Me.ContentComboBox.IsDropDownOpen = True
    End Sub

    ''' <summary>
    ''' The reference check skips the write when SelectedItem already holds this exact instance.
    ''' Otherwise the assignment triggers OnSelectedItemChanged, which already resolves the text, so
    ''' the next call resolves it a second time. A cleared combo box copies Nothing across.
    ''' </summary>
    Private Sub ContentComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If Not ReferenceEquals(SelectedItem, Me.ContentComboBox.SelectedItem) Then
            SelectedItem = Me.ContentComboBox.SelectedItem
        End If
        UpdateSelectionText()
    End Sub

    ''' <summary>
    ''' Runs for both host and combo-box changes to SelectedItem. The shared callback receives its
    ''' owner only as a DependencyObject, hence the TryCast.
    ''' </summary>
    Private Shared Sub OnSelectedItemChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim dropdown = TryCast(d, TitledDropdown)
        dropdown?.UpdateSelectionText()
    End Sub

    ''' <summary>
    ''' Forwards the new index to the combo box. The default of -1 clears its selection, and when
    ''' the selection actually changes, the combo's SelectionChanged copies the new item, or
    ''' Nothing, into SelectedItem. The null check covers the case where the combo box has not been
    ''' created yet.
    ''' </summary>
    Private Shared Sub OnSelectedIndexChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim dropdown = TryCast(d, TitledDropdown)
        If dropdown IsNot Nothing AndAlso dropdown.ContentComboBox IsNot Nothing Then
            dropdown.ContentComboBox.SelectedIndex = CInt(e.NewValue)
        End If
    End Sub

    Private Shared Sub OnDisplayMemberPathChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim dropdown = TryCast(d, TitledDropdown)
        dropdown?.UpdateSelectionText()
    End Sub

    ''' <summary>
    ''' Text a host writes into SelectionText appears in the block as is, until the next
    ''' UpdateSelectionText replaces it with the resolved text. A null value shows as an empty
    ''' string.
    ''' </summary>
    Private Shared Sub OnSelectionTextChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim dropdown = TryCast(d, TitledDropdown)
        If dropdown IsNot Nothing AndAlso dropdown.SelectionTextBlock IsNot Nothing Then
            dropdown.SelectionTextBlock.Text = If(e.NewValue?.ToString(), String.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Writes the text block directly as well as through SelectionText, because the property's
    ''' callback only fires when the value changes. In the constructor, for example, SelectionText
    ''' is already empty, so only the direct write sets the block.
    ''' </summary>
    Private Sub UpdateSelectionText()
        Dim resolvedText = ResolveSelectionText(SelectedItem)
        SelectionText = resolvedText
        If SelectionTextBlock IsNot Nothing Then
            SelectionTextBlock.Text = resolvedText
        End If
    End Sub

    ''' <summary>
    ''' Works in three steps: Nothing gives an empty string, and a blank or whitespace-only path
    ''' falls back to the item's ToString. Otherwise the path is looked up as one public instance
    ''' property, ignoring case.
    ''' </summary>
    Private Function ResolveSelectionText(selectedItem As Object) As String
        If selectedItem Is Nothing Then
            Return String.Empty
        End If

        If String.IsNullOrWhiteSpace(DisplayMemberPath) Then
            Return selectedItem.ToString()
        End If

        ' The path is a single property name, not a dotted chain. With DisplayMemberPath "name",
        ' an item whose Name is "Oak" yields "Oak". "Owner.Name" or a missing property finds
        ' nothing and so gives an empty string, as does a property whose value is Nothing.
        Dim resolvedValue = selectedItem.GetType().GetProperty(DisplayMemberPath, Reflection.BindingFlags.IgnoreCase Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)?.GetValue(selectedItem)
        Return If(resolvedValue?.ToString(), String.Empty)
    End Function

End Class
