' A WPF user control that shows one staff record as a card. Assigning the StaffUnit dependency
' property triggers OnStaffUnitChanged, which calls Refresh to copy the name, PID, phone,
' formatted gross salary and initials into the named text elements. The constructor also calls
' Refresh after InitializeComponent, so a card with no staff shows blanks and "--". IsSelected is
' only stored here and is not read by this code.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class StaffCard
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Defaults to False and has no change callback, so changing it does not re-render any text.
    ''' </summary>
    Public Shared ReadOnly IsSelectedProperty As DependencyProperty =
        DependencyProperty.Register(
            NameOf(IsSelected),
            GetType(Boolean),
            GetType(StaffCard),
            New PropertyMetadata(False))

    ''' <summary>
    ''' The change callback makes every assignment, including one from a binding, refresh the card,
    ''' and a null value clears it.
    ''' </summary>
    Public Shared ReadOnly StaffUnitProperty As DependencyProperty =
        DependencyProperty.Register(
            NameOf(StaffUnit),
            GetType(Staff_Unit),
            GetType(StaffCard),
            New PropertyMetadata(Nothing, AddressOf OnStaffUnitChanged))

    ''' <summary>
    ''' Display mode name set by the host (HumanResourcesWindow uses "Scheme"); the card itself does not read it.
    ''' </summary>
    Public Shared ReadOnly Style_ModeProperty As DependencyProperty =
        DependencyProperty.Register(
            NameOf(Style_Mode),
            GetType(String),
            GetType(StaffCard),
            New PropertyMetadata(String.Empty))

    Public Property IsSelected As Boolean
        Get
            Return CBool(GetValue(IsSelectedProperty))
        End Get
        Set(value As Boolean)
            SetValue(IsSelectedProperty, value)
        End Set
    End Property

    Public Property StaffUnit As Staff_Unit
        Get
            Return CType(GetValue(StaffUnitProperty), Staff_Unit)
        End Get
        Set(value As Staff_Unit)
            SetValue(StaffUnitProperty, value)
        End Set
    End Property

    Public Property Style_Mode As String
        Get
            Return CStr(GetValue(Style_ModeProperty))
        End Get
        Set(value As String)
            SetValue(Style_ModeProperty, value)
        End Set
    End Property

    Public Sub New()
        InitializeComponent()
        Refresh()
    End Sub

    Private Shared Sub OnStaffUnitChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim control = TryCast(d, StaffCard)
        If control IsNot Nothing Then
            control.Refresh()
        End If
    End Sub

    Private Sub Refresh()
        ' Returns without doing anything while the named elements have not been created yet.
        If NameText Is Nothing Then Return

        Dim staff = StaffUnit
        If staff Is Nothing Then
            NameText.Text = ""
            PidText.Text = ""
            PhoneText.Text = ""
            GrossSalaryText.Text = ""
            InitialsText.Text = "--"
            Return
        End If

        ' A blank display name shows a placeholder label, while a blank PID or phone shows empty
        ' text.
        NameText.Text = If(String.IsNullOrWhiteSpace(staff.Display_Name), "(без назив)", staff.Display_Name)
        PidText.Text = If(String.IsNullOrWhiteSpace(staff.PID), "", staff.PID)
        PhoneText.Text = If(String.IsNullOrWhiteSpace(staff.Phone), "", staff.Phone)
        GrossSalaryText.Text = FormatNullableDecimal(staff.Gross_Sallary)
        InitialsText.Text = BuildInitials(staff.Name, staff.Surname)
    End Sub

    ''' <summary>
    ''' A null value gives an empty string. Otherwise the separators follow the current culture, so
    ''' 12345.5 becomes "12,345.50" under en-US.
    ''' </summary>
    Private Shared Function FormatNullableDecimal(value As Decimal?) As String
        If Not value.HasValue Then Return ""
        Return value.Value.ToString("N2", CultureInfo.CurrentCulture)
    End Function

    ''' <summary>
    ''' Takes the first character of each trimmed part and upper-cases it invariantly. For example,
    ''' " ana " and "petrova" give "AP", a blank name with "Ivanov" gives "I", and two blank parts
    ''' give "--".
    ''' </summary>
    Private Shared Function BuildInitials(name As String, surname As String) As String
        Dim initials = ""

        If Not String.IsNullOrWhiteSpace(name) Then
            initials &= name.Trim().Substring(0, 1).ToUpperInvariant()
        End If

        If Not String.IsNullOrWhiteSpace(surname) Then
            initials &= surname.Trim().Substring(0, 1).ToUpperInvariant()
        End If

        If initials.Length = 0 Then
            Return "--"
        End If

        Return initials
    End Function
End Class
