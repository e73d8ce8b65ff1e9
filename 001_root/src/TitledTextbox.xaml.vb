' A WPF user control that shows a caption beside one entry box, a plain TextBox or a PasswordBox
' depending on IsPassword, with all its settings held in dependency properties. Text is the shared
' value: in password mode, typing in the PasswordBox is copied into Text, and changes to Text or
' to IsPassword are pushed back into the PasswordBox. Equality checks on each side stop the two
' updates from feeding each other endlessly. The mouse and focus handlers route clicks on the
' caption or on an unfocused box to the visible box and select any existing content, so new typing
' replaces it.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class TitledTextbox
    Inherits System.Windows.Controls.UserControl

    Public Shared ReadOnly UseAlmanacThemeProperty As DependencyProperty = DependencyProperty.Register(
        NameOf(UseAlmanacTheme),
        GetType(Boolean),
        GetType(TitledTextbox),
        New PropertyMetadata(False))

    Public Shared ReadOnly TitleProperty As DependencyProperty = DependencyProperty.Register(
        NameOf(Title),
        GetType(String),
        GetType(TitledTextbox),
        New PropertyMetadata(String.Empty))

    ''' <summary>
    ''' Registered as two-way by default, so a binding on Text writes user edits back to its source
    ''' without declaring Mode=TwoWay; every change also runs OnTextChanged to keep the PasswordBox
    ''' in step.
    ''' </summary>
    Public Shared ReadOnly TextProperty As DependencyProperty = DependencyProperty.Register(
        NameOf(Text),
        GetType(String),
        GetType(TitledTextbox),
        New FrameworkPropertyMetadata(String.Empty, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnTextChanged))

    ''' <summary>
    ''' The default caption column is a fixed 170-unit pixel width, not Auto or star sizing.
    ''' </summary>
    Public Shared ReadOnly TitleWidthProperty As DependencyProperty = DependencyProperty.Register(
        NameOf(TitleWidth),
        GetType(GridLength),
        GetType(TitledTextbox),
        New PropertyMetadata(New GridLength(170)))

    Public Shared ReadOnly ControlHeightProperty As DependencyProperty = DependencyProperty.Register(
        NameOf(ControlHeight),
        GetType(Double),
        GetType(TitledTextbox),
        New PropertyMetadata(42.0R))

    Public Shared ReadOnly ContentAlignmentProperty As DependencyProperty = DependencyProperty.Register(
        NameOf(ContentAlignment),
        GetType(TextAlignment),
        GetType(TitledTextbox),
        New PropertyMetadata(TextAlignment.Left))

    Public Shared ReadOnly ReadOnlyContentProperty As DependencyProperty = DependencyProperty.Register(
        NameOf(ReadOnlyContent),
        GetType(Boolean),
        GetType(TitledTextbox),
        New PropertyMetadata(False))

    ''' <summary>
    ''' Turning this on runs OnIsPasswordChanged, which loads the current Text into the PasswordBox.
    ''' </summary>
    Public Shared ReadOnly IsPasswordProperty As DependencyProperty = DependencyProperty.Register(
        NameOf(IsPassword),
        GetType(Boolean),
        GetType(TitledTextbox),
        New PropertyMetadata(False, AddressOf OnIsPasswordChanged))

    ''' <summary>
    ''' Hint shown in the empty entry.
    ''' </summary>
    Public Shared ReadOnly PlaceholderProperty As DependencyProperty = DependencyProperty.Register(
        NameOf(Placeholder),
        GetType(String),
        GetType(TitledTextbox),
        New PropertyMetadata(String.Empty))

    ''' <summary>
    ''' Key naming the field for its host; the control itself does not read it.
    ''' </summary>
    Public Shared ReadOnly OwnerProperty As DependencyProperty = DependencyProperty.Register(
        NameOf(Owner),
        GetType(String),
        GetType(TitledTextbox),
        New PropertyMetadata(String.Empty))

    ''' <summary>
    ''' Marks the field as part of its window's form data; the control itself does not read it.
    ''' </summary>
    Public Shared ReadOnly IsFormDataProperty As DependencyProperty = DependencyProperty.Register(
        NameOf(IsFormData),
        GetType(Boolean),
        GetType(TitledTextbox),
        New PropertyMetadata(False))

    ''' <summary>
    ''' Margin around the caption.
    ''' </summary>
    Public Shared ReadOnly MinMarginProperty As DependencyProperty = DependencyProperty.Register(
        NameOf(MinMargin),
        GetType(Thickness),
        GetType(TitledTextbox),
        New PropertyMetadata(New Thickness(0)))

    ''' <summary>
    ''' Margin around the entry.
    ''' </summary>
    Public Shared ReadOnly MaxMarginProperty As DependencyProperty = DependencyProperty.Register(
        NameOf(MaxMargin),
        GetType(Thickness),
        GetType(TitledTextbox),
        New PropertyMetadata(New Thickness(0)))

    Public Property UseAlmanacTheme As Boolean
        Get
            Return CBool(GetValue(UseAlmanacThemeProperty))
        End Get
        Set(value As Boolean)
            SetValue(UseAlmanacThemeProperty, value)
        End Set
    End Property

    Public Sub New()
        InitializeComponent()

        ' The TextBox's TextChanged is re-raised with the control as sender and the original
        ' arguments, so hosts can listen without reaching into the template. Password edits do not
        ' raise this event; they only update Text.
        AddHandler ContentTextBox.TextChanged,
            Sub(sender, e)
                RaiseEvent TextChanged(Me, e)
            End Sub
    End Sub

    Public Event TextChanged As TextChangedEventHandler

    Public Property Title As String
        Get
            Return CStr(GetValue(TitleProperty))
        End Get
        Set(value As String)
            SetValue(TitleProperty, value)
        End Set
    End Property

    Public Property Text As String
        Get
            Return CStr(GetValue(TextProperty))
        End Get
        Set(value As String)
            SetValue(TextProperty, value)
        End Set
    End Property

    Public Property TitleWidth As GridLength
        Get
            Dim value = GetValue(TitleWidthProperty)

            ' Falls back to the GridLength structure's default rather than failing the cast if the
            ' store yields Nothing.
            If value Is Nothing Then
                Return New GridLength()
            End If

            Return CType(value, GridLength)
        End Get
        Set(value As GridLength)
            SetValue(TitleWidthProperty, value)
        End Set
    End Property

    Public Property ControlHeight As Double
        Get
            Return CDbl(GetValue(ControlHeightProperty))
        End Get
        Set(value As Double)
            SetValue(ControlHeightProperty, value)
        End Set
    End Property

    Public Property ContentAlignment As TextAlignment
        Get
            Return CType(GetValue(ContentAlignmentProperty), TextAlignment)
        End Get
        Set(value As TextAlignment)
            SetValue(ContentAlignmentProperty, value)
        End Set
    End Property

    Public Property ReadOnlyContent As Boolean
        Get
            Return CBool(GetValue(ReadOnlyContentProperty))
        End Get
        Set(value As Boolean)
            SetValue(ReadOnlyContentProperty, value)
        End Set
    End Property

    Public Property IsPassword As Boolean
        Get
            Return CBool(GetValue(IsPasswordProperty))
        End Get
        Set(value As Boolean)
            SetValue(IsPasswordProperty, value)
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

    Public Property Owner As String
        Get
            Return CStr(GetValue(OwnerProperty))
        End Get
        Set(value As String)
            SetValue(OwnerProperty, value)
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
    ''' Selects the whole entry of the visible box.
    ''' </summary>
    Public Sub SelectAll()
        ' Only the box matching IsPassword is acted on, since that is the one the user sees.
        If IsPassword Then
            ContentPasswordBox.SelectAll()
        Else
            ContentTextBox.SelectAll()
        End If
    End Sub

    ''' <summary>
    ''' Gives keyboard focus to the visible box and selects its content; the early return keeps
    ''' focus from moving on to the TextBox in password mode.
    ''' </summary>
    Public Sub FocusContent()
        If IsPassword Then
            ContentPasswordBox.Focus()
            SelectPasswordBoxContent()
            Return
        End If

        ContentTextBox.Focus()
        SelectTextBoxContent()
    End Sub

    ''' <summary>
    ''' A click on the caption acts like a click on the entry; marking it handled stops the press
    ''' from reaching parent elements.
    ''' </summary>
    Private Sub TitlePanel_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        FocusContent()
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Runs when focus arrives by any route, such as Tab, so the whole entry is selected and typing
    ''' replaces it.
    ''' </summary>
    Private Sub ContentTextBox_GotKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs)
        SelectTextBoxContent()
    End Sub

    Private Sub ContentPasswordBox_GotKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs)
        SelectPasswordBoxContent()
    End Sub

    ''' <summary>
    ''' On the first click into an unfocused box, it focuses and selects everything and marks the
    ''' press handled, so the box's own mouse handling does not place the caret and clear that
    ''' selection. Once the box already has focus, the early return lets later clicks position the
    ''' caret normally.
    ''' </summary>
    Private Sub ContentTextBox_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        If ContentTextBox.IsKeyboardFocusWithin Then
            Return
        End If

        ContentTextBox.Focus()
        SelectTextBoxContent()
        e.Handled = True
    End Sub

    Private Sub ContentPasswordBox_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        If ContentPasswordBox.IsKeyboardFocusWithin Then
            Return
        End If

        ContentPasswordBox.Focus()
        SelectPasswordBoxContent()
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Selects only when there is text, so an empty box is left alone.
    ''' </summary>
    Private Sub SelectTextBoxContent()
        If ContentTextBox.Text.Length > 0 Then
            ContentTextBox.SelectAll()
        End If
    End Sub

    Private Sub SelectPasswordBoxContent()
        If ContentPasswordBox.Password.Length > 0 Then
            ContentPasswordBox.SelectAll()
        End If
    End Sub

    ''' <summary>
    ''' Fires both for user typing and when OnTextChanged or OnIsPasswordChanged sets Password. The
    ''' guard breaks the loop: typing "a" makes Password "a" while Text is still empty, so Text
    ''' becomes "a"; OnTextChanged then finds Password already equal to "a" and writes nothing back.
    ''' </summary>
    Private Sub ContentPasswordBox_PasswordChanged(sender As Object, e As RoutedEventArgs)
        If Text <> ContentPasswordBox.Password Then
            Text = ContentPasswordBox.Password
        End If
    End Sub

    ''' <summary>
    ''' Pushes a new Text into the PasswordBox, but only in password mode. A Nothing value is
    ''' treated as an empty string, so setting Text to Nothing while Password holds "abc" clears the
    ''' box. The inequality check avoids resetting Password to the value it already holds, which
    ''' would raise PasswordChanged again for no change.
    ''' </summary>
    Private Shared Sub OnTextChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim control = TryCast(d, TitledTextbox)

        If control Is Nothing Then
            Return
        End If

        Dim newText = TryCast(e.NewValue, String)
        If newText Is Nothing Then
            newText = String.Empty
        End If

        If control.IsPassword AndAlso control.ContentPasswordBox.Password <> newText Then
            control.ContentPasswordBox.Password = newText
        End If
    End Sub

    ''' <summary>
    ''' Acts only when IsPassword becomes True, copying Text into the box so the masked entry shows
    ''' the current value. Switching back to False leaves the PasswordBox content untouched.
    ''' </summary>
    Private Shared Sub OnIsPasswordChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim control = TryCast(d, TitledTextbox)

        If control Is Nothing OrElse Not CBool(e.NewValue) Then
            Return
        End If

        If control.ContentPasswordBox.Password <> control.Text Then
            control.ContentPasswordBox.Password = control.Text
        End If
    End Sub
End Class
