' Shows a drop-down of every LanguageX value, each with a display name and a two-letter code, and
' mirrors the choice through the dependency property SelectedLanguage. A user pick in the combo
' box writes SelectionText, SelectionCode and then SelectedLanguage. Any change to
' SelectedLanguage, from the combo, a binding or code, runs the property callback, which re-syncs
' the combo and both strings and raises LanguageChanged once the control is loaded.
' IsSyncingSelection stops the combo's own SelectionChanged, fired during a sync, from writing
' back.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class LanguageSelector
    Inherits UserControl

    Public Shared ReadOnly TitleProperty As DependencyProperty =
        DependencyProperty.Register(
            NameOf(Title),
            GetType(String),
            GetType(LanguageSelector),
            New PropertyMetadata(String.Empty))

    Public Shared ReadOnly TitleWidthProperty As DependencyProperty =
        DependencyProperty.Register(
            NameOf(TitleWidth),
            GetType(GridLength),
            GetType(LanguageSelector),
            New PropertyMetadata(New GridLength(86)))

    ''' <summary>
    ''' Binds two-way by default, so a plain binding carries user picks back to the source. The
    ''' default Makedonski never runs the change callback, which fires only when the value actually
    ''' changes.
    ''' </summary>
    Public Shared ReadOnly SelectedLanguageProperty As DependencyProperty =
        DependencyProperty.Register(
            NameOf(SelectedLanguage),
            GetType(LanguageX),
            GetType(LanguageSelector),
            New FrameworkPropertyMetadata(
                LanguageX.Makedonski,
                FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
                AddressOf OnSelectedLanguagePropertyChanged))

    Public Shared ReadOnly SelectionTextProperty As DependencyProperty =
        DependencyProperty.Register(
            NameOf(SelectionText),
            GetType(String),
            GetType(LanguageSelector),
            New PropertyMetadata(String.Empty))

    Public Shared ReadOnly SelectionCodeProperty As DependencyProperty =
        DependencyProperty.Register(
            NameOf(SelectionCode),
            GetType(String),
            GetType(LanguageSelector),
            New PropertyMetadata(String.Empty))

    ''' <summary>
    ''' Code is computed once from the enum in the constructor, so the item keeps its code even if
    ''' the name passed in differs from GetLanguageName.
    ''' </summary>
    Private NotInheritable Class LanguageOption
        Public Sub New(language As LanguageX, name As String)
            Me.Language = language
            Me.Name = name
            Me.Code = GetLanguageCode(language)
        End Sub

        Public ReadOnly Property Language As LanguageX
        Public ReadOnly Property Name As String
        Public ReadOnly Property Code As String
    End Class

    ''' <summary>
    ''' Holds one option per enum value, in the order Enum.GetValues returns them. It is built once
    ''' in the constructor and never changed afterwards.
    ''' </summary>
    Private ReadOnly Languages As ObservableCollection(Of LanguageOption)
    ''' <summary>
    ''' True only while SyncComboBoxSelection writes SelectedValue, so the SelectionChanged handler
    ''' ignores that programmatic change instead of looping back into SelectedLanguage.
    ''' </summary>
    Private IsSyncingSelection As Boolean

    Public Sub New()
        InitializeComponent()

        Languages = New ObservableCollection(Of LanguageOption)(
            [Enum].GetValues(GetType(LanguageX)) _
                .Cast(Of LanguageX)() _
                .Select(Function(language As LanguageX) New LanguageOption(language, GetLanguageName(language))))
        LanguageComboBox.ItemsSource = Languages
        ' Needed because the default SelectedLanguage never triggers the callback, so
        ' SelectionText and SelectionCode would otherwise stay empty until the first change.
        SyncComboBoxSelection()
    End Sub

    Public Event LanguageChanged As EventHandler(Of LanguageChangedEventArgs)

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
            Dim value = GetValue(TitleWidthProperty)
            If value Is Nothing Then Return Nothing
            Return CType(value, GridLength)
        End Get
        Set(value As GridLength)
            SetValue(TitleWidthProperty, value)
        End Set
    End Property

    Public Property SelectedLanguage As LanguageX
        Get
            Return CType(GetValue(SelectedLanguageProperty), LanguageX)
        End Get
        Set(value As LanguageX)
            SetValue(SelectedLanguageProperty, value)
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

    Public Property SelectionCode As String
        Get
            Return CStr(GetValue(SelectionCodeProperty))
        End Get
        Set(value As String)
            SetValue(SelectionCodeProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Exposes the inner combo box so outside code can reach it directly, for example to set focus
    ''' order or attach handlers.
    ''' </summary>
    Public ReadOnly Property ComboBox As ComboBox
        Get
            Return LanguageComboBox
        End Get
    End Property

    Public Sub FocusDropdown()
        LanguageComboBox.Focus()
    End Sub

    Private Shared Sub OnSelectedLanguagePropertyChanged(dependencyObject As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim selector = TryCast(dependencyObject, LanguageSelector)
        If selector Is Nothing Then
            Return
        End If

        ' Runs even before load, so values set from XAML or initial bindings still select the
        ' matching item and fill the text and code.
        selector.SyncComboBoxSelection()

        ' Only a loaded control raises the event, so initial assignments made before load notify
        ' no listener.
        If selector.IsLoaded Then
            selector.RaiseLanguageChanged(CType(e.NewValue, LanguageX))
        End If
    End Sub

    Private Sub LanguageComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If IsSyncingSelection Then
            Return
        End If

        ' SelectedItem is Nothing when the selection is cleared; the cast also yields Nothing for
        ' a foreign item, and both cases leave every property unchanged.
        Dim selectedOption = TryCast(LanguageComboBox.SelectedItem, LanguageOption)
        If selectedOption Is Nothing Then
            Return
        End If

        SelectionText = selectedOption.Name
        SelectionCode = selectedOption.Code
        ' Set last, so the callback's re-sync sees a SelectedLanguage that already matches.
        ' Re-picking the current language changes nothing, so no callback and no event follow.
        SelectedLanguage = selectedOption.Language
    End Sub

    Private Sub SyncComboBoxSelection()
        ' Guards calls made before the combo box exists, such as the property callback firing
        ' during XAML initialisation.
        If LanguageComboBox Is Nothing Then
            Return
        End If

        IsSyncingSelection = True
        ' The enum matches an item only if the combo's SelectedValuePath points at
        ' LanguageOption.Language.
        LanguageComboBox.SelectedValue = SelectedLanguage
        SelectionText = GetLanguageName(SelectedLanguage)
        SelectionCode = GetLanguageCode(SelectedLanguage)
        IsSyncingSelection = False
    End Sub

    ''' <summary>
    ''' Clicking the title area acts like clicking the combo: it takes focus and opens the list.
    ''' </summary>
    Private Sub TitlePanel_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        FocusDropdown()
        LanguageComboBox.IsDropDownOpen = True
    End Sub

    Private Sub RaiseLanguageChanged(language As LanguageX)
        RaiseEvent LanguageChanged(Me, New LanguageChangedEventArgs(language))
    End Sub

    ''' <summary>
    ''' Returns the language's own name, with non-Latin scripts only for Chinese and Arabic. Any
    ''' unlisted enum value falls back to its member name.
    ''' </summary>
    Private Shared Function GetLanguageName(language As LanguageX) As String
        Select Case language
            Case LanguageX.Makedonski : Return "Makedonski"
            Case LanguageX.Albanski : Return "Shqip"
            Case LanguageX.Turski : Return "Turkce"
            Case LanguageX.Angliski : Return "English"
            Case LanguageX.Germanski : Return "Deutsch"
            Case LanguageX.Italijanski : Return "Italiano"
            Case LanguageX.Francuski : Return "Francais"
            Case LanguageX.Ruski : Return "Russkiy"
            Case LanguageX.Spanski : Return "Espanol"
            Case LanguageX.Srpski : Return "Srpski"
            Case LanguageX.Grcki : Return "Ellinika"
            Case LanguageX.Kineski : Return "中文"
            Case LanguageX.Arapski : Return "العربية"
            Case Else : Return language.ToString()
        End Select
    End Function

    Private Shared Function GetLanguageCode(language As LanguageX) As String
        Select Case language
            Case LanguageX.Makedonski : Return "MK"
            Case LanguageX.Albanski : Return "SQ"
            Case LanguageX.Turski : Return "TR"
            Case LanguageX.Angliski : Return "EN"
            Case LanguageX.Germanski : Return "DE"
            Case LanguageX.Italijanski : Return "IT"
            Case LanguageX.Francuski : Return "FR"
            Case LanguageX.Ruski : Return "RU"
            Case LanguageX.Spanski : Return "ES"
            Case LanguageX.Srpski : Return "SR"
            Case LanguageX.Grcki : Return "EL"
            Case LanguageX.Kineski : Return "ZH"
            Case LanguageX.Arapski : Return "AR"
            ' Unlisted values take the first two letters of the member name, upper-cased, so a
            ' member named Portugalski would give "PO". A one-letter name gives a single
            ' character.
            Case Else : Return language.ToString().Substring(0, Math.Min(2, language.ToString().Length)).ToUpperInvariant()
        End Select
    End Function
End Class
