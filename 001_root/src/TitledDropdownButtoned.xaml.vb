' A WPF user control that pairs a title area with a combo box and keeps several derived values in
' step with it. Changes to the combo box selection, SelectedItem, DisplayMemberPath or
' Warn_None_Selected all go through ResolveSelectionText and RefreshWarningState, which recompute
' SelectionText and IsWarningActive. Checked is synced both ways with TitleCheckBox, and every
' change to it raises CheckedChanged. The constructor wires the combo box handlers and then pushes
' the initial ShowButton, CheckBoxVisible and Checked values onto the named elements.
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input

Public Class TitledDropdownButtoned
    Inherits UserControl

    Public Shared ReadOnly TitleProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(Title), GetType(String), GetType(TitledDropdownButtoned), New PropertyMetadata(String.Empty))

    ''' <summary>
    ''' Defaults to a fixed GridLength of 170 units rather than Auto or star sizing.
    ''' </summary>
    Public Shared ReadOnly TitleWidthProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(TitleWidth), GetType(GridLength), GetType(TitledDropdownButtoned), New PropertyMetadata(New GridLength(170)))

    Public Shared ReadOnly ItemsSourceProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(ItemsSource), GetType(IEnumerable), GetType(TitledDropdownButtoned), New PropertyMetadata(Nothing))

    ''' <summary>
    ''' Binds two-way by default, so a plain binding writes the selected item back to its source.
    ''' Any change recomputes SelectionText and the warning state.
    ''' </summary>
    Public Shared ReadOnly SelectedItemProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(SelectedItem), GetType(Object), GetType(TitledDropdownButtoned),
                                    New FrameworkPropertyMetadata(Nothing,
                                                                  FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
                                                                  AddressOf OnSelectionOrWarningChanged))

    ''' <summary>
    ''' Shares the selection callback because ResolveSelectionText reads this path, so changing it
    ''' refreshes SelectionText for the current item.
    ''' </summary>
    Public Shared ReadOnly DisplayMemberPathProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(DisplayMemberPath), GetType(String), GetType(TitledDropdownButtoned), New PropertyMetadata(String.Empty, AddressOf OnSelectionOrWarningChanged))

    Public Shared ReadOnly SelectedValuePathProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(SelectedValuePath), GetType(String), GetType(TitledDropdownButtoned), New PropertyMetadata(String.Empty))

    Public Shared ReadOnly IsDropdownEnabledProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(IsDropdownEnabled), GetType(Boolean), GetType(TitledDropdownButtoned), New PropertyMetadata(True))

    ''' <summary>
    ''' Written by the control whenever the selection, DisplayMemberPath or Warn_None_Selected
    ''' changes, so a value set from outside lasts only until the next such change.
    ''' </summary>
    Public Shared ReadOnly SelectionTextProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(SelectionText), GetType(String), GetType(TitledDropdownButtoned), New PropertyMetadata(String.Empty))

    ''' <summary>
    ''' When true, IsWarningActive follows whether SelectedItem is Nothing. When false,
    ''' IsWarningActive stays false.
    ''' </summary>
    Public Shared ReadOnly Warn_None_SelectedProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(Warn_None_Selected), GetType(Boolean), GetType(TitledDropdownButtoned),
                                    New PropertyMetadata(False, AddressOf OnSelectionOrWarningChanged))

    ''' <summary>
    ''' The callback shows or collapses the button label and resizes its grid column.
    ''' </summary>
    Public Shared ReadOnly ShowButtonProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(ShowButton), GetType(Boolean), GetType(TitledDropdownButtoned),
                                    New PropertyMetadata(True, AddressOf OnShowButtonChanged))

    Public Shared ReadOnly CheckBoxVisibleProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(CheckBoxVisible), GetType(Boolean), GetType(TitledDropdownButtoned),
                                    New PropertyMetadata(False, AddressOf OnCheckBoxVisibleChanged))

    ''' <summary>
    ''' Binds two-way by default. The callback pushes the value onto TitleCheckBox and raises
    ''' CheckedChanged.
    ''' </summary>
    Public Shared ReadOnly CheckedProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(Checked), GetType(Boolean), GetType(TitledDropdownButtoned),
                                    New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnCheckedChanged))

    ''' <summary>
    ''' In the code shown, this only decides whether a click on the title panel also opens the
    ''' dropdown. Focusing happens either way.
    ''' </summary>
    Public Shared ReadOnly CanOpenDropdownProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(CanOpenDropdown), GetType(Boolean), GetType(TitledDropdownButtoned), New PropertyMetadata(True))

    Public Shared ReadOnly DropdownPlacementProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(DropdownPlacement), GetType(PlacementMode), GetType(TitledDropdownButtoned), New PropertyMetadata(PlacementMode.Bottom))

    ''' <summary>
    ''' The CLR wrapper below has no setter. Within this class only RefreshWarningState writes this
    ''' value.
    ''' </summary>
    Public Shared ReadOnly IsWarningActiveProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(IsWarningActive), GetType(Boolean), GetType(TitledDropdownButtoned), New PropertyMetadata(False))

    ''' <summary>
    ''' Marks the field as part of its window's form data; the control itself does not read it.
    ''' </summary>
    Public Shared ReadOnly IsFormDataProperty As DependencyProperty = DependencyProperty.Register(
        NameOf(IsFormData),
        GetType(Boolean),
        GetType(TitledDropdownButtoned),
        New PropertyMetadata(False))

    ''' <summary>
    ''' Text of the title button.
    ''' </summary>
    Public Shared ReadOnly ButtonContentProperty As DependencyProperty = DependencyProperty.Register(
        NameOf(ButtonContent),
        GetType(String),
        GetType(TitledDropdownButtoned),
        New PropertyMetadata("..."))

    Public Shared ReadOnly ContentMinWidthProperty As DependencyProperty = DependencyProperty.Register(
        NameOf(ContentMinWidth),
        GetType(Double),
        GetType(TitledDropdownButtoned),
        New PropertyMetadata(0.0))

    ''' <summary>
    ''' Positive infinity is the default and places no upper bound on the width.
    ''' </summary>
    Public Shared ReadOnly ContentMaxWidthProperty As DependencyProperty = DependencyProperty.Register(
        NameOf(ContentMaxWidth),
        GetType(Double),
        GetType(TitledDropdownButtoned),
        New PropertyMetadata(Double.PositiveInfinity))

    ''' <summary>
    ''' Space between the caption and the list.
    ''' </summary>
    Public Shared ReadOnly Title_ContentSeparatorProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(Title_ContentSeparator), GetType(Double), GetType(TitledDropdownButtoned),
                                    New PropertyMetadata(0.0, AddressOf OnTitle_ContentSeparatorChanged))

    ''' <summary>
    ''' Raised when the title button label receives a left mouse press.
    ''' </summary>
    Public Event ButtonClicked As RoutedEventHandler
    ''' <summary>
    ''' Raised after every change of Checked, whether it came from the check box or from code or a
    ''' binding.
    ''' </summary>
    Public Event CheckedChanged As RoutedEventHandler

    ''' <summary>
    ''' InitializeComponent must run first so the named elements exist. The Apply calls are needed
    ''' because property-changed callbacks do not fire for default values, so without them the
    ''' elements would not reflect ShowButton True, CheckBoxVisible False or Checked False at start.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        AddHandler ContentComboBox.SelectionChanged, AddressOf ContentComboBox_SelectionChanged
        AddHandler ContentComboBox.PreviewKeyDown, AddressOf ContentComboBox_PreviewKeyDown
        ApplyButtonVisibility()
        ApplyCheckBoxVisibility()
        ApplyChecked()
    End Sub

    Public Property Title As String
        Get
            Return CStr(GetValue(TitleProperty))
        End Get
        Set(ByVal value As String)
            SetValue(TitleProperty, value)
        End Set
    End Property

    Public Property TitleWidth As GridLength
        Get
            Return CType(GetValue(TitleWidthProperty), GridLength)
        End Get
        Set(ByVal value As GridLength)
            SetValue(TitleWidthProperty, value)
        End Set
    End Property

    Public Property ItemsSource As IEnumerable
        Get
            Return CType(GetValue(ItemsSourceProperty), IEnumerable)
        End Get
        Set(ByVal value As IEnumerable)
            SetValue(ItemsSourceProperty, value)
        End Set
    End Property

    Public Property SelectedItem As Object
        Get
            Return GetValue(SelectedItemProperty)
        End Get
        Set(ByVal value As Object)
            SetValue(SelectedItemProperty, value)
        End Set
    End Property

    Public Property DisplayMemberPath As String
        Get
            Return CStr(GetValue(DisplayMemberPathProperty))
        End Get
        Set(ByVal value As String)
            SetValue(DisplayMemberPathProperty, value)
        End Set
    End Property

    Public Property SelectedValuePath As String
        Get
            Return CStr(GetValue(SelectedValuePathProperty))
        End Get
        Set(ByVal value As String)
            SetValue(SelectedValuePathProperty, value)
        End Set
    End Property

    Public Property IsDropdownEnabled As Boolean
        Get
            Return CBool(GetValue(IsDropdownEnabledProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsDropdownEnabledProperty, value)
        End Set
    End Property

    Public Property SelectionText As String
        Get
            Return CStr(GetValue(SelectionTextProperty))
        End Get
        Set(ByVal value As String)
            SetValue(SelectionTextProperty, value)
        End Set
    End Property

    Public Property Warn_None_Selected As Boolean
        Get
            Return CBool(GetValue(Warn_None_SelectedProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(Warn_None_SelectedProperty, value)
        End Set
    End Property

    Public Property ShowButton As Boolean
        Get
            Return CBool(GetValue(ShowButtonProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(ShowButtonProperty, value)
        End Set
    End Property

    Public Property CheckBoxVisible As Boolean
        Get
            Return CBool(GetValue(CheckBoxVisibleProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(CheckBoxVisibleProperty, value)
        End Set
    End Property

    Public Property Checked As Boolean
        Get
            Return CBool(GetValue(CheckedProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(CheckedProperty, value)
        End Set
    End Property

    Public Property CanOpenDropdown As Boolean
        Get
            Return CBool(GetValue(CanOpenDropdownProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(CanOpenDropdownProperty, value)
        End Set
    End Property

    Public Property DropdownPlacement As PlacementMode
        Get
            Return CType(GetValue(DropdownPlacementProperty), PlacementMode)
        End Get
        Set(ByVal value As PlacementMode)
            SetValue(DropdownPlacementProperty, value)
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

    Public Property ButtonContent As String
        Get
            Return CStr(GetValue(ButtonContentProperty))
        End Get
        Set(value As String)
            SetValue(ButtonContentProperty, value)
        End Set
    End Property

    Public Property ContentMinWidth As Double
        Get
            Return CDbl(GetValue(ContentMinWidthProperty))
        End Get
        Set(value As Double)
            SetValue(ContentMinWidthProperty, value)
        End Set
    End Property

    Public Property ContentMaxWidth As Double
        Get
            Return CDbl(GetValue(ContentMaxWidthProperty))
        End Get
        Set(value As Double)
            SetValue(ContentMaxWidthProperty, value)
        End Set
    End Property

    Public Property Title_ContentSeparator As Double
        Get
            Return CDbl(GetValue(Title_ContentSeparatorProperty))
        End Get
        Set(value As Double)
            SetValue(Title_ContentSeparatorProperty, value)
        End Set
    End Property

    Public ReadOnly Property IsWarningActive As Boolean
        Get
            Return CBool(GetValue(IsWarningActiveProperty))
        End Get
    End Property

    ''' <summary>
    ''' Gives callers direct access to the inner combo box, for example to set properties this
    ''' control does not wrap.
    ''' </summary>
    Public ReadOnly Property ComboBox As ComboBox
        Get
            Return ContentComboBox
        End Get
    End Property

    ''' <summary>
    ''' Only moves keyboard focus. Opening the dropdown is left to the caller or to the title-panel
    ''' click.
    ''' </summary>
    Public Sub FocusDropdown()
        ContentComboBox.Focus()
    End Sub

    ''' <summary>
    ''' A click anywhere on the title panel acts like a click on the combo box. It focuses it and,
    ''' if CanOpenDropdown is true, opens the list.
    ''' </summary>
    Private Sub TitlePanel_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        FocusDropdown()

        If CanOpenDropdown Then
            ContentComboBox.IsDropDownOpen = True
        End If
    End Sub

    Private Sub TitleButtonLabel_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        ' Callers receive this control as the sender, not the label element.
        RaiseEvent ButtonClicked(Me, New RoutedEventArgs())
        ' Marking the press handled stops it from bubbling further, so ancestors that handle the
        ' same mouse event do not also react to a button click.
        e.Handled = True
    End Sub

    ''' <summary>
    ''' The text comes from the combo box's own current item, while RefreshWarningState reads this
    ''' control's SelectedItem property.
    ''' </summary>
    Private Sub ContentComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        SelectionText = ResolveSelectionText(ContentComboBox.SelectedItem)
        RefreshWarningState()
    End Sub

    Private Sub ContentComboBox_PreviewKeyDown(sender As Object, e As KeyEventArgs)

        ' Enter only closes a list that is already open, and it is consumed so it goes no further.
        ' When the list is closed, Enter passes through untouched.
        If e.Key = Key.Enter AndAlso ContentComboBox.IsDropDownOpen Then
            ContentComboBox.IsDropDownOpen = False
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Shared by SelectedItem, DisplayMemberPath and Warn_None_Selected, since each of them affects
    ''' SelectionText or IsWarningActive.
    ''' </summary>
    Private Shared Sub OnSelectionOrWarningChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim sender = TryCast(d, TitledDropdownButtoned)
        If sender Is Nothing Then Return

        sender.SelectionText = sender.ResolveSelectionText(sender.SelectedItem)
        sender.RefreshWarningState()
    End Sub

    ''' <summary>
    ''' The separator becomes right padding on the title panel. For example, a value of 8 gives
    ''' Thickness(0, 0, 8, 0). The guard skips the change if the panel does not exist yet.
    ''' </summary>
    Private Shared Sub OnTitle_ContentSeparatorChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim sender = TryCast(d, TitledDropdownButtoned)
        If sender Is Nothing OrElse sender.TitlePanel Is Nothing Then Return

        sender.TitlePanel.Padding = New Thickness(0, 0, sender.Title_ContentSeparator, 0)
    End Sub

    Private Shared Sub OnShowButtonChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim sender = TryCast(d, TitledDropdownButtoned)
        sender?.ApplyButtonVisibility()
    End Sub

    Private Shared Sub OnCheckBoxVisibleChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim sender = TryCast(d, TitledDropdownButtoned)
        sender?.ApplyCheckBoxVisibility()
    End Sub

    ''' <summary>
    ''' The check box is updated before the event is raised, so handlers of CheckedChanged already
    ''' see the two in agreement.
    ''' </summary>
    Private Shared Sub OnCheckedChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim sender = TryCast(d, TitledDropdownButtoned)
        If sender Is Nothing Then Return

        sender.ApplyChecked()
        sender.RaiseCheckedChanged()
    End Sub

    Private Sub ApplyButtonVisibility()
        ' The guard lets the constructor call this safely even if the named elements are absent.
        If TitleButtonLabel Is Nothing OrElse TitleButtonColumn Is Nothing Then Return

        If ShowButton Then
            TitleButtonLabel.Visibility = Visibility.Visible
            ' A 42-unit column holds the label. When the label is hidden, width 0 removes the
            ' column's space entirely rather than leaving a gap.
            TitleButtonColumn.Width = New GridLength(42)
        Else
            TitleButtonLabel.Visibility = Visibility.Collapsed
            TitleButtonColumn.Width = New GridLength(0)
        End If
    End Sub

    Private Sub ApplyCheckBoxVisibility()
        If TitleCheckBox Is Nothing Then Return

        TitleCheckBox.Visibility = If(CheckBoxVisible, Visibility.Visible, Visibility.Collapsed)
    End Sub

    Private Sub ApplyChecked()
        If TitleCheckBox Is Nothing Then Return

        ' IsChecked is a nullable Boolean. When it is Nothing, the comparison yields Nothing,
        ' which If treats as false, so an indeterminate check box is left as it is. Skipping equal
        ' values avoids re-triggering the check box's own handler.
        If TitleCheckBox.IsChecked <> Checked Then
            TitleCheckBox.IsChecked = Checked
        End If
    End Sub

    ''' <summary>
    ''' Copies the check box state into Checked. That fires OnCheckedChanged, whose ApplyChecked
    ''' then finds both sides equal, so the round trip ends after one pass.
    ''' </summary>
    Private Sub TitleCheckBox_CheckedChanged(sender As Object, e As RoutedEventArgs)
        Dim newChecked = Checked

        ' As in ApplyChecked, an indeterminate check box makes this comparison Nothing, so Checked
        ' is not written.
        If TitleCheckBox.IsChecked <> newChecked Then

            Checked = CBool(TitleCheckBox.IsChecked)
        End If

        ' Marked handled so the check box's routed event stops here, and outside code listens to
        ' CheckedChanged instead.
        e.Handled = True
    End Sub

    Private Sub RaiseCheckedChanged()
        RaiseEvent CheckedChanged(Me, New RoutedEventArgs())
    End Sub

    Private Sub RefreshWarningState()
        ' For example, Warn_None_Selected True with SelectedItem Nothing gives True. Either flag
        ' being false, or any item being selected, gives False.
        SetValue(IsWarningActiveProperty, Warn_None_Selected AndAlso SelectedItem Is Nothing)
    End Sub

    ''' <summary>
    ''' Nothing gives an empty string, and a blank DisplayMemberPath falls back to ToString.
    ''' Otherwise the path is treated as one public instance property name, matched without regard
    ''' to case, so "name" finds Name. Dotted paths are not followed. A missing property or a
    ''' Nothing value gives an empty string.
    ''' </summary>
    Private Function ResolveSelectionText(selectedItem As Object) As String
        If selectedItem Is Nothing Then Return String.Empty

        If String.IsNullOrWhiteSpace(DisplayMemberPath) Then
            Return selectedItem.ToString()
        End If

        ' With IgnoreCase, reflection throws AmbiguousMatchException if the item's type has two
        ' public properties whose names differ only by case.
        Dim propertyInfo As PropertyInfo = selectedItem.GetType().GetProperty(DisplayMemberPath, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.IgnoreCase)
        Dim propertyValue = propertyInfo?.GetValue(selectedItem)
        Return If(propertyValue?.ToString(), String.Empty)
    End Function
End Class
