' Implements a WPF user control for editing one staff record. Setting the StaffUnit dependency
' property calls OnStaffUnitChanged, which runs Refresh to copy the record into the input fields;
' BuildStaffUnit reads the fields back into that same object, or into a new one when none is
' bound. The control never saves anything itself: Escape, F9 and the two buttons only raise
' CancelRequested or SaveRequested for the host to handle. Enter moves focus through the inputs in
' InputFields order, the salary box accepts only digits, and municipality entries are strings made
' of a code, a space and a name.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Threading

Partial Public Class StaffEditorControl
    Inherits UserControl

    ''' <summary>
    ''' The default is Nothing, which Refresh shows as a new record, and every change of value
    ''' refreshes the displayed fields through OnStaffUnitChanged.
    ''' </summary>
    Public Shared ReadOnly StaffUnitProperty As DependencyProperty = _
        DependencyProperty.Register( _
            "StaffUnit", _
            GetType(Staff_Unit), _
            GetType(StaffEditorControl), _
            New PropertyMetadata(Nothing, AddressOf OnStaffUnitChanged))

    ''' <summary>
    ''' Both events are raised from keyboard shortcuts and from the buttons, so the host gets the
    ''' same signal either way.
    ''' </summary>
    Public Event CancelRequested As RoutedEventHandler
    Public Event SaveRequested As RoutedEventHandler

    Public Sub New()
        ' Inicijalizacija na kontrolata.
        InitializeComponent()
        ' PreviewKeyDown tunnels from the control down to its children, so Enter, Escape and F9
        ' are caught and marked handled before any field sees them.
        AddHandler PreviewKeyDown, AddressOf StaffEditorControl_PreviewKeyDown

        AddTextBoxHandlers()

        AddHandler GrossSalaryTextBox.PreviewTextInput, AddressOf IntegerTextBox_PreviewTextInput
        DataObject.AddPastingHandler(GrossSalaryTextBox, AddressOf IntegerTextBox_Pasting)
        ConfigureSpecialFields()
        ConfigureMunicipalityDropdown()

        ' This must come after InitializeComponent, because Refresh returns early while TitleText
        ' is still Nothing.
        Refresh()
    End Sub

    Public Property StaffUnit As Staff_Unit
        Get
            Return CType(GetValue(StaffUnitProperty), Staff_Unit)
        End Get
        Set(value As Staff_Unit)
            SetValue(StaffUnitProperty, value)
        End Set
    End Property

    Public Sub FocusFirstField()
        ' Fokus vo prv tekst poleto.
        Dispatcher.BeginInvoke(Sub()
                                   NameTextBox.FocusContent()
                                   NameTextBox.SelectAll()
                               End Sub, DispatcherPriority.Input)
    End Sub

    ''' <summary>
    ''' The bound object is reused when present, so its ID is kept and the edit changes StaffUnit in
    ''' place. An empty municipality becomes String.Empty, an empty salary becomes Nothing, and Role
    ''' is set to Employee whatever it was before.
    ''' </summary>
    Public Function BuildStaffUnit() As Staff_Unit
        ' Kreiranje na objekt pod uslov.
        Dim unit As Staff_Unit = If(StaffUnit, New Staff_Unit())

        ' Prenesuvanje vo objektot.
        unit.Name = NameTextBox.Text.Trim()
        unit.Surname = SurnameTextBox.Text.Trim()
        unit.Phone = PhoneTextBox.Text.Trim()
        unit.PID = PidTextBox.Text.Trim()
        unit.Position = PositionTextBox.Text.Trim()
        unit.Municipality_Code = SelectedMunicipalityCode()
        unit.Bank_Account_Number = BankAccountTextBox.Text.Trim()
        ' The field holds digits only, so the text is parsed as a whole Decimal value.
        unit.Gross_Sallary = ParseNullableInteger(GrossSalaryTextBox.Text)
        unit.Employed_From = EmployedFromDatePicker.SelectedDate
        unit.Role = User_Role.Employee

        Return unit
    End Function

    Private Shared Sub OnStaffUnitChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        ' Obnova na ekran.
        Dim editor = TryCast(d, StaffEditorControl)
        editor?.Refresh()
    End Sub

    Private Sub Refresh()
        ' Provera pred aktivnosta.
        If TitleText Is Nothing Then Return

        ' Zapamtuvanje na objekt.
        Dim unit As Staff_Unit = StaffUnit
        ' Only an ID above zero counts as an edit; a unit with ID 0 is shown as new, although its
        ' field values are still loaded.
        Dim isEdit As Boolean = unit IsNot Nothing AndAlso unit.ID > 0

        TitleText.Text = If(isEdit, "Едит на вработен", "Нов вработен")
        ModeText.Text = If(isEdit, $"ID: {unit.ID}", "Подготвено за нов запис")

        NameTextBox.Text = If(unit?.Name, "")
        SurnameTextBox.Text = If(unit?.Surname, "")
        PhoneTextBox.Text = If(unit?.Phone, "")
        PidTextBox.Text = If(unit?.PID, "")
        PositionTextBox.Text = If(unit?.Position, "")
        SelectMunicipality(unit?.Municipality_Code)
        BankAccountTextBox.Text = If(unit?.Bank_Account_Number, "")
        ' Decimal.Truncate drops the fraction, so a stored 1234.56 shows as "1234".
        GrossSalaryTextBox.Text = If((unit IsNot Nothing AndAlso unit.Gross_Sallary.HasValue), Decimal.Truncate(unit.Gross_Sallary.Value).ToString("0", CultureInfo.InvariantCulture), "")
        EmployedFromDatePicker.SelectedDate = unit?.Employed_From
    End Sub

    Private Sub AddTextBoxHandlers()
        ' Only text boxes get the select-all behaviour; the dropdown and the date picker are left
        ' out of this list.
        Dim fields = EditorFields()

        For Each field In fields
            AddHandler field.GotKeyboardFocus, AddressOf EditorTextBox_GotKeyboardFocus
            AddHandler field.PreviewMouseLeftButtonDown, AddressOf EditorTextBox_PreviewMouseLeftButtonDown
        Next
    End Sub

    Private Sub StaffEditorControl_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        Select Case e.Key
            Case Key.Enter
                e.Handled = True
                FocusNextField() ' Skok na sledno pole.
            Case Key.Escape
                e.Handled = True
                RaiseEvent CancelRequested(Me, New RoutedEventArgs()) ' Izvestuvanje nadvoresniot kod.
            Case Key.F9
                e.Handled = True
                RaiseEvent SaveRequested(Me, New RoutedEventArgs()) ' Izvestuvanje nadvoresniot kod.
        End Select
    End Sub

    Private Sub FocusNextField()
        Dim fields = InputFields()
        Dim focusedInput = FindFocusedInput(fields)

        ' Zapis na kontrola vo fokus.
        Dim currentIndex = Array.IndexOf(fields, focusedInput)
        ' The index wraps around over the nine inputs: focus on the date picker (index 8) goes
        ' back to index 0, and when no input has focus the index is -1, so focus also goes to
        ' index 0.
        Dim nextIndex = If(currentIndex >= 0 AndAlso currentIndex < fields.Length - 1, currentIndex + 1, 0)

        ' Fokusiranje na narednata vlezna kontrola.
        FocusInput(fields(nextIndex))
    End Sub

    Private Function EditorFields() As TitledTextbox()
        Return {
            NameTextBox,
            SurnameTextBox,
            PhoneTextBox,
            PidTextBox,
            PositionTextBox,
            BankAccountTextBox,
            GrossSalaryTextBox
        }
    End Function

    Private Function InputFields() As UIElement()
        Return {
            NameTextBox,
            SurnameTextBox,
            PhoneTextBox,
            PidTextBox,
            PositionTextBox,
            MunicipalityCodeDropdown,
            BankAccountTextBox,
            GrossSalaryTextBox,
            EmployedFromDatePicker
        }
    End Function

    ''' <summary>
    ''' IsKeyboardFocusWithin also counts focus held by an inner element, such as the text box
    ''' inside a TitledTextbox; the first match is returned.
    ''' </summary>
    Private Shared Function FindFocusedInput(fields As UIElement()) As UIElement
        For Each field In fields
            Dim element = TryCast(field, FrameworkElement)

            If element IsNot Nothing AndAlso element.IsKeyboardFocusWithin Then
                Return field
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' The checks run in order: text boxes get focus and selected content, dropdowns use their own
    ''' focus method, and anything else, such as the date picker, uses plain Focus.
    ''' </summary>
    Private Shared Sub FocusInput(field As UIElement)
        Dim box = TryCast(field, TitledTextbox)

        ' Fokus vo tekst poleto.
        If box IsNot Nothing Then
            box.FocusContent()
            box.SelectAll()
            Return
        End If

        Dim dropdown = TryCast(field, TitledDropdown)

        If dropdown IsNot Nothing Then
            dropdown.FocusDropdown()
            Return
        End If

        ' Fokusiranje na narednata vlezna kontrola.
        field?.Focus()
    End Sub

    Private Sub ConfigureSpecialFields()
        ' The labels are built from numeric character codes through MkText instead of string
        ' literals.
        MunicipalityCodeDropdown.Title = MkText( _
            &H428, &H438, &H444, &H440, &H430, &H20, &H43E, &H43F, &H448, &H442, &H438, &H43D, &H430)
        EmployedFromDatePicker.LabelText = _
            MkText(&H412, &H440, &H430, &H431, &H43E, &H442, &H435, &H43D, &H20, &H43E, &H434)
        EmployedFromDatePicker.ShowLabel = False
        EmployedFromDatePicker.ShowLabel = True
    End Sub

    Private Sub ConfigureMunicipalityDropdown()
        MunicipalityCodeDropdown.ItemsSource = _
        listComunities_MK.OrderBy(New Func(Of String, String)(AddressOf MunicipalityName)).ToList()
        MunicipalityCodeDropdown.SelectedItem = Nothing
    End Sub


    Private Function SelectedMunicipalityCode() As String
        ' Vrakjanje na rezultatot.
        Dim value = TryCast(MunicipalityCodeDropdown.SelectedItem, String)
        ' The code is the text before the first space; for an entry such as "12 Sample" this
        ' returns "12".
        Return If(String.IsNullOrWhiteSpace(value), String.Empty, value.Split(" "c)(0).Trim())
    End Function

    Private Sub SelectMunicipality(code As String)
        ' Proverka dali ima vrednost.
        If String.IsNullOrWhiteSpace(code) Then
            MunicipalityCodeDropdown.SelectedItem = Nothing
            Return
        End If

        ' Izbor na element vo dropdown.
        MunicipalityCodeDropdown.SelectedItem = _
            listComunities_MK.FirstOrDefault(Function(x) x.StartsWith(code.Trim() & " ", StringComparison.Ordinal))
    End Sub

    Private Shared Function MunicipalityName(value As String) As String
        ' Provera pred aktivnosta.
        If String.IsNullOrWhiteSpace(value) Then Return String.Empty

        ' Splitting into at most two parts keeps names that contain spaces whole; an entry with no
        ' space is sorted by its full text.
        Dim parts = value.Split({" "c}, 2)
        ' Vrakjanje na rezultatot.
        Return If(parts.Length > 1, parts(1), value)
    End Function

    ''' <summary>
    ''' Each integer becomes one UTF-16 character through ChrW.
    ''' </summary>
    Private Shared Function MkText(ParamArray codes As Integer()) As String
        ' Konverzija od Unicode broevi vo tekst.
        Return New String(codes.Select(Function(code) ChrW(code)).ToArray())
    End Function

    ''' <summary>
    ''' Selecting everything on focus means typing replaces the old value instead of adding to it.
    ''' </summary>
    Private Sub EditorTextBox_GotKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs)
        Dim box = TryCast(sender, TitledTextbox)
        ' Selektiranje na tekstot.
        box?.SelectAll()
    End Sub

    Private Sub EditorTextBox_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        Dim box = TryCast(sender, TitledTextbox)

        ' Provera pred aktivnosta.
        If box IsNot Nothing AndAlso Not box.IsKeyboardFocusWithin Then
            e.Handled = True
            box.FocusContent()
        End If
    End Sub

    Private Sub IntegerTextBox_PreviewTextInput(sender As Object, e As TextCompositionEventArgs)
        ' Any typed text with a non-digit is blocked, including minus signs, decimal separators
        ' and spaces.
        e.Handled = Not IsIntegerText(e.Text)
    End Sub

    Private Sub IntegerTextBox_Pasting(sender As Object, e As DataObjectPastingEventArgs)
        ' Provera pred aktivnosta.
        If Not e.DataObject.GetDataPresent(DataFormats.Text) Then
            e.CancelCommand()
            Return
        End If

        Dim text = TryCast(e.DataObject.GetData(DataFormats.Text), String)

        If Not IsIntegerText(text) Then
            e.CancelCommand()
        End If
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs)
        ' Izvestuvanje nadvoresniot kod.
        RaiseEvent CancelRequested(Me, e)
    End Sub

    Private Sub SaveButton_Click(sender As Object, e As RoutedEventArgs)
        ' Izvestuvanje nadvoresniot kod.
        RaiseEvent SaveRequested(Me, e)
    End Sub

    Private Shared Function IsIntegerText(text As String) As Boolean
        ' Provera pred aktivnosta.
        If String.IsNullOrEmpty(text) Then Return False

        Return text.All(Function(c) Char.IsDigit(c))
    End Function

    Private Shared Function ParseNullableInteger(text As String) As Decimal?
        ' Presmetka na izraz.
        If String.IsNullOrWhiteSpace(text) Then Return Nothing

        Dim value As Decimal
        Return If(
            Decimal.TryParse(text, NumberStyles.Integer, CultureInfo.InvariantCulture, value),
            New Decimal?(value),
            Nothing)
    End Function

    Private Shared Function ParseNullableDate(text As String) As Date?
        ' Presmetka na izraz.
        If String.IsNullOrWhiteSpace(text) Then Return Nothing

        Dim value As Date

        Return If(
            Date.TryParse(text, CultureInfo.CurrentCulture, DateTimeStyles.None, value) OrElse
            Date.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.None, value),
            New Date?(value),
            Nothing)
    End Function
End Class
