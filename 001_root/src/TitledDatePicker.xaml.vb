' A captioned date field that wraps ContentDatePicker. It exposes dependency properties for the
' caption, its width and margins, the selected date, a maximum date, focus mode and value font
' size. It forwards focus requests and final-part queries to the inner picker. SelectedDate binds
' two-way by default. Every change in its value goes through OnSelectedDateChanged and raises
' SelectedDateChanged with the old and new dates. Clicking the caption panel moves focus into the
' date field.
Imports System.Windows
Imports System.Windows.Input

Public Class TitledDatePicker

    Public Shared ReadOnly UseAlmanacThemeProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(UseAlmanacTheme), GetType(Boolean), GetType(TitledDatePicker), New PropertyMetadata(False))

    Public Shared ReadOnly TitleProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(Title), GetType(String),
                                    GetType(TitledDatePicker), New PropertyMetadata(String.Empty))

    ''' <summary>
    ''' With BindsTwoWayByDefault, a binding written without a Mode pushes edits back to its source.
    ''' The callback runs only on a real change, so assigning the same date again raises no event.
    ''' </summary>
    Public Shared ReadOnly SelectedDateProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(SelectedDate), GetType(Date?),
                                    GetType(TitledDatePicker),
                                    New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, New PropertyChangedCallback(AddressOf OnSelectedDateChanged)))

    ''' <summary>
    ''' GridLength(170) is a fixed width of 170 device-independent pixels, not a star or auto size.
    ''' </summary>
    Public Shared ReadOnly TitleWidthProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(TitleWidth), GetType(GridLength),
                                    GetType(TitledDatePicker), New PropertyMetadata(New GridLength(170)))

    Public Shared ReadOnly MaxDateProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(MaxDate), GetType(Date?),
                                    GetType(TitledDatePicker), New PropertyMetadata(Nothing))

    ''' <summary>
    ''' Defaults to FocusableEditable; other DateCardPickerFocusMode values change how the inner
    ''' picker takes focus.
    ''' </summary>
    Public Shared ReadOnly FocusModeProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(FocusMode), GetType(DateCardPickerFocusMode),
                                    GetType(TitledDatePicker), New PropertyMetadata(DateCardPickerFocusMode.FocusableEditable))

    Public Shared ReadOnly ValueFontSizeProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(ValueFontSize), GetType(Double),
                                    GetType(TitledDatePicker), New PropertyMetadata(13.0))

    ''' <summary>
    ''' Marks the field as part of its window's form data; the control itself does not read it.
    ''' </summary>
    Public Shared ReadOnly IsFormDataProperty As DependencyProperty = DependencyProperty.Register(
        NameOf(IsFormData),
        GetType(Boolean),
        GetType(TitledDatePicker),
        New PropertyMetadata(False))

    ''' <summary>
    ''' Margin around the caption.
    ''' </summary>
    Public Shared ReadOnly MinMarginProperty As DependencyProperty = DependencyProperty.Register(
        NameOf(MinMargin),
        GetType(Thickness),
        GetType(TitledDatePicker),
        New PropertyMetadata(New Thickness(1)))

    ''' <summary>
    ''' Margin around the date field.
    ''' </summary>
    Public Shared ReadOnly MaxMarginProperty As DependencyProperty = DependencyProperty.Register(
        NameOf(MaxMargin),
        GetType(Thickness),
        GetType(TitledDatePicker),
        New PropertyMetadata(New Thickness(1)))


    Public Sub New()
        InitializeComponent()
    End Sub

    Public Property UseAlmanacTheme As Boolean
        Get
            Return GetValue(UseAlmanacThemeProperty)
        End Get
        Set(value As Boolean)
            SetValue(UseAlmanacThemeProperty, value)
        End Set
    End Property

    Public Property Title As String
        Get
            Return CStr(GetValue(TitleProperty))
        End Get
        Set(value As String)
            SetValue(TitleProperty, value)
        End Set
    End Property

    Public Property SelectedDate As Date?
        Get
            ' A cleared date is stored as Nothing, and the cast returns an empty Date? rather than
            ' failing.
            Return CType(GetValue(SelectedDateProperty), Date?)
        End Get
        Set(value As Date?)
            SetValue(SelectedDateProperty, value)
        End Set
    End Property

    Public Property TitleWidth As GridLength
        Get
            Dim value = GetValue(TitleWidthProperty)
            Return If(value Is Nothing, Nothing, CType(value, GridLength))
        End Get
        Set(value As GridLength)
            SetValue(TitleWidthProperty, value)
        End Set
    End Property

    ''' <summary>Максимален дозволен датум. Проследува до ContentDatePicker.</summary>
    Public Property MaxDate As Date?
        Get
            Return CType(GetValue(MaxDateProperty), Date?)
        End Get
        Set(value As Date?)
            SetValue(MaxDateProperty, value)
        End Set
    End Property

    ''' <summary>Режим на фокусирање. Постави на NotFocusable за дати без запис.</summary>
    Public Property FocusMode As DateCardPickerFocusMode
        Get
            Return CType(GetValue(FocusModeProperty), DateCardPickerFocusMode)
        End Get
        Set(value As DateCardPickerFocusMode)
            SetValue(FocusModeProperty, value)
        End Set
    End Property

    ''' <summary>Font size за вредностите во ContentDatePicker.</summary>
    Public Property ValueFontSize As Double
        Get
            Return CDbl(GetValue(ValueFontSizeProperty))
        End Get
        Set(value As Double)
            SetValue(ValueFontSizeProperty, value)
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

    Public Event SelectedDateChanged As EventHandler(Of RoutedPropertyChangedEventArgs(Of Date?))

    ''' <summary>
    ''' Focus handling lives entirely in ContentDatePicker. This wrapper lets callers and the
    ''' caption click focus the field without reaching the inner control.
    ''' </summary>
    Public Sub FocusContent()

        ContentDatePicker.FocusContent()

    End Sub

    ''' <summary>Враќа True ако фокусираниот дел е последниот во редицата (година за DMY/MDY, ден за YMD).</summary>
    Public Function IsFinalDatePartFocused() As Boolean
        ' The answer comes from the inner picker, so it depends on that picker's current date
        ' order and focused part.
        Return ContentDatePicker.IsFinalDatePartFocused()
    End Function

    Private Sub TitlePanel_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)

        ' A click on the caption behaves like a click on the field itself.
        FocusContent()
        ' Marking the event handled keeps ancestors' MouseLeftButtonDown handlers from acting on
        ' this click after focus has moved.
        e.Handled = True

    End Sub

    Private Shared Sub OnSelectedDateChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)

        ' TryCast with ?. makes this a no-op for any other object. Clearing a set date gives
        ' OldValue as that date and NewValue as Nothing, which become an empty Date? in the event
        ' arguments.
        TryCast(d, TitledDatePicker)?.RaiseEventSelectedDateChanged(CType(e.OldValue, Date?), CType(e.NewValue, Date?))

    End Sub

    Private Sub RaiseEventSelectedDateChanged(oldValue As Date?, newValue As Date?)
        ' RoutedPropertyChangedEventArgs is used only as the argument type. This is a plain CLR
        ' event, so it does not bubble and only handlers attached directly to this instance
        ' receive it.
        RaiseEvent SelectedDateChanged(Me, New RoutedPropertyChangedEventArgs(Of Date?)(oldValue, newValue))
    End Sub

End Class
