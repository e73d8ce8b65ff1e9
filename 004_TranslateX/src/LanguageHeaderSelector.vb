' A header control that lets the user pick a LanguageX value from a combo box and exposes the
' choice as the two-way SelectedLanguage dependency property plus a short SelectionCode string.
' The constructor fills the combo box with one option per enum value, each with a display name and
' a two-letter code. Changes flow both ways: the property callback pushes the value into the combo
' box and the code, and a user pick writes back into both properties. IsSyncingSelection stops the
' programmatic push from being read back as a user pick, and LanguageChanged fires only once the
' control is loaded.
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class LanguageHeaderSelector
    Inherits Controls.UserControl

    ''' <summary>
    ''' Holds one option per LanguageX value, in the order Enum.GetValues returns them, which is
    ''' sorted by underlying value.
    ''' </summary>
    Private ReadOnly Languages As ObjectModel.ObservableCollection(Of LanguageOption)

    ''' <summary>
    ''' True only while SyncComboBoxSelection is setting the combo box, so the SelectionChanged
    ''' handler ignores the change that this causes.
    ''' </summary>
    Private IsSyncingSelection As Boolean

    Public Event LanguageChanged As EventHandler(Of LanguageChangedEventArgs)

    ''' <summary>
    ''' BindsTwoWayByDefault lets a binding on SelectedLanguage receive the user's pick without
    ''' declaring a two-way mode in the binding itself.
    ''' </summary>
    Public Shared ReadOnly SelectedLanguageProperty As DependencyProperty =
        DependencyProperty.Register(
            NameOf(SelectedLanguage),
            GetType(LanguageX),
            GetType(LanguageHeaderSelector),
            New FrameworkPropertyMetadata(
                LanguageX.Makedonski,
                FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
                AddressOf OnSelectedLanguagePropertyChanged))

    ''' <summary>
    ''' A plain string with no change callback. It is written by SyncComboBoxSelection and by the
    ''' selection handler, and setting it from outside does not change the selected language.
    ''' </summary>
    Public Shared ReadOnly SelectionCodeProperty As DependencyProperty =
        DependencyProperty.Register(
            NameOf(SelectionCode),
            GetType(String),
            GetType(LanguageHeaderSelector),
            New PropertyMetadata(String.Empty))

    Public Sub New()
        InitializeComponent()
        Languages = New ObjectModel.ObservableCollection(Of LanguageOption)(
            [Enum].GetValues(GetType(LanguageX)).
                Cast(Of LanguageX)().
                Select(Function(language) New LanguageOption(
                    language,
                    GetLanguageName(language),
                    GetLanguageCode(language))))
        LanguageComboBox.ItemsSource = Languages
        ' Pushes the default or already-set SelectedLanguage into the combo box now that the items
        ' exist.
        SyncComboBoxSelection()
    End Sub

    Public Property SelectedLanguage As LanguageX
        Get
            Return CType(GetValue(SelectedLanguageProperty), LanguageX)
        End Get
        Set(value As LanguageX)
            SetValue(SelectedLanguageProperty, value)
        End Set
    End Property

    Public Property SelectionCode As String
        Get
            Return CStr(GetValue(SelectionCodeProperty))
        End Get
        Set(value As String)
            SetValue(SelectionCodeProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' WPF calls this only when the value actually changes, so setting the same language again
    ''' neither resyncs the combo box nor raises the event.
    ''' </summary>
    Private Shared Sub OnSelectedLanguagePropertyChanged(dependencyObject As DependencyObject,
                                                         e As DependencyPropertyChangedEventArgs)
        Dim currentSelector = TryCast(dependencyObject, LanguageHeaderSelector)
        If currentSelector Is Nothing Then Return

        currentSelector.SyncComboBoxSelection()

        ' Values applied before the control is loaded, such as initial bindings, update the combo
        ' box but raise no event.
        If currentSelector.IsLoaded Then
            currentSelector.RaiseLanguageChanged(CType(e.NewValue, LanguageX))
        End If
    End Sub

    Private Sub LanguageComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If IsSyncingSelection Then Return

        Dim [option] = TryCast(LanguageComboBox.SelectedItem, LanguageOption)
        If [option] Is Nothing Then Return

        ' SelectionCode is set before SelectedLanguage. Setting SelectedLanguage runs the change
        ' callback, which resyncs the combo box under IsSyncingSelection and rewrites
        ' SelectionCode with the same code.
        SelectionCode = [option].Code
        SelectedLanguage = [option].Language
    End Sub

    Private Sub SyncComboBoxSelection()
        ' The change callback can run before InitializeComponent has created the combo box, and
        ' then there is nothing to sync yet.
        If LanguageComboBox Is Nothing Then Return

        IsSyncingSelection = True
        LanguageComboBox.SelectedValue = SelectedLanguage
        SelectionCode = GetLanguageCode(SelectedLanguage)
        IsSyncingSelection = False
    End Sub

    Private Sub RaiseLanguageChanged(language As LanguageX)
        RaiseEvent LanguageChanged(Me, New LanguageChangedEventArgs(language))
    End Sub

    ''' <summary>
    ''' A click anywhere on the header surface focuses the combo box and opens its drop-down, not
    ''' only a click on the combo box itself.
    ''' </summary>
    Private Sub HeaderSurface_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs)
        LanguageComboBox.Focus()
        LanguageComboBox.IsDropDownOpen = True
    End Sub

    Private Shared Function GetLanguageName(language As LanguageX) As String
        Select Case language
            Case LanguageX.Makedonski
                Return "Македонски"
            Case LanguageX.Albanski
                Return "Shqip"
            Case LanguageX.Turski
                Return "Türkçe"
            Case LanguageX.Angliski
                Return "English"
            Case LanguageX.Germanski
                Return "Deutsch"
            Case LanguageX.Italijanski
                Return "Italiano"
            Case LanguageX.Francuski
                Return "Français"
            Case LanguageX.Ruski
                Return "Русский"
            Case LanguageX.Spanski
                Return "Español"
            Case LanguageX.Srpski
                Return "Српски"
            Case LanguageX.Grcki
                Return "Ελληνικά"
            Case LanguageX.Kineski
                Return "中文"
            Case LanguageX.Arapski
                Return "العربية"
            ' Any value without a listed name is shown by its enum member name.
            Case Else
                Return language.ToString()
        End Select
    End Function

    Private Shared Function GetLanguageCode(language As LanguageX) As String
        Select Case language
            Case LanguageX.Makedonski
                Return "MK"
            Case LanguageX.Albanski
                Return "SQ"
            Case LanguageX.Turski
                Return "TR"
            Case LanguageX.Angliski
                Return "EN"
            Case LanguageX.Germanski
                Return "DE"
            Case LanguageX.Italijanski
                Return "IT"
            Case LanguageX.Francuski
                Return "FR"
            Case LanguageX.Ruski
                Return "RU"
            Case LanguageX.Spanski
                Return "ES"
            Case LanguageX.Srpski
                Return "SR"
            Case LanguageX.Grcki
                Return "EL"
            Case LanguageX.Kineski
                Return "ZH"
            Case LanguageX.Arapski
                Return "AR"
            Case Else
                ' The fallback takes the first two letters of the enum name in upper case, so
                ' Romanski gives RO; Math.Min stops a name shorter than two characters from
                ' throwing in Substring.
                Return language.ToString().Substring(0, Math.Min(2, language.ToString().Length)).ToUpperInvariant()
        End Select
    End Function

    ''' <summary>
    ''' An immutable item that pairs one language with its display name and its code for the combo
    ''' box.
    ''' </summary>
    Private NotInheritable Class LanguageOption
        Public Sub New(language As LanguageX, name As String, code As String)
            Me.Language = language
            Me.Name = name
            Me.Code = code
        End Sub

        Public ReadOnly Property Language As LanguageX
        Public ReadOnly Property Name As String
        Public ReadOnly Property Code As String
    End Class

End Class
