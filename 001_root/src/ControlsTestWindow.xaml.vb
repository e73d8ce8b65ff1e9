' Builds a test window that shows the project's titled input, dropdown, label, prompt and grid
' controls with sample data, and lets the user switch the display language at runtime. The
' constructor fills the language and sample lists, binds them to the controls, selects the
' language held by TranslationManager and then translates every caption once. Each later selection
' in the language dropdown writes the new language back to TranslationManager and reruns
' ApplyTranslations. That call resets all titles, rebuilds the grid columns and resets the status
' line. Button, checkbox and prompt handlers report their outcome through StatusText using the
' same Tr lookup.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports TranslateX

Partial Public Class ControlsTestWindow
    Inherits Window

    Private ReadOnly Languages As List(Of LanguageOption)
    Private ReadOnly Options As List(Of SampleOption)
    ''' <summary>
    ''' Set only while SelectCurrentLanguage changes the dropdown, so the selection handler skips
    ''' retranslating during that step; the constructor translates once afterwards.
    ''' </summary>
    Private IsApplyingLanguage As Boolean

    Public Sub New()
        InitializeComponent()

        ' Both lists are created before ConfigureControls and SelectCurrentLanguage, which bind
        ' them and index into them.
        Languages = CreateLanguageOptions()
        Options = New List(Of SampleOption) From {
            New SampleOption("TXT", "TitledTextbox"),
            New SampleOption("INT", "TitledInteger"),
            New SampleOption("DRP", "TitledDropdown"),
            New SampleOption("DAT", "TitledDatePicker")
        }

        ' Order matters: the selection handler is wired in ConfigureControls before the language
        ' is selected, and ApplyTranslations runs last so the first translation uses the language
        ' chosen there.
        ConfigureControls()
        SelectCurrentLanguage()
        ApplyTranslations()
    End Sub

    ''' <summary>
    ''' Each entry pairs a LanguageX value with its name written in that language, and Id follows
    ''' list order from 1 to 13. The first entry is the fallback used by SelectCurrentLanguage.
    ''' </summary>
    Private Shared Function CreateLanguageOptions() As List(Of LanguageOption)
        Return New List(Of LanguageOption) From {
            New LanguageOption(1, LanguageX.Makedonski, "Македонски"),
            New LanguageOption(2, LanguageX.Albanski, "Shqip"),
            New LanguageOption(3, LanguageX.Turski, "Türkçe"),
            New LanguageOption(4, LanguageX.Angliski, "English"),
            New LanguageOption(5, LanguageX.Germanski, "Deutsch"),
            New LanguageOption(6, LanguageX.Italijanski, "Italiano"),
            New LanguageOption(7, LanguageX.Francuski, "Français"),
            New LanguageOption(8, LanguageX.Ruski, "Русский"),
            New LanguageOption(9, LanguageX.Spanski, "Español"),
            New LanguageOption(10, LanguageX.Srpski, "Српски"),
            New LanguageOption(11, LanguageX.Grcki, "Ελληνικά"),
            New LanguageOption(12, LanguageX.Kineski, "中文"),
            New LanguageOption(13, LanguageX.Arapski, "العربية")
        }
    End Function

    Private Sub ConfigureControls()
        LanguageDropdown.ItemsSource = Languages
        AddHandler LanguageDropdown.ComboBox.SelectionChanged, AddressOf LanguageDropdown_SelectionChanged

        BasicDropdown.ItemsSource = Options
        ' Both dropdowns share the same list but start on different items, index 0 and index 1, so
        ' the list must hold at least two entries.
        BasicDropdown.SelectedItem = Options(0)
        ButtonedDropdown.ItemsSource = Options
        ButtonedDropdown.SelectedItem = Options(1)
        ButtonedDropdown.Checked = True

        DateField.SelectedDate = DateTime.Today
        ' These label lines are set once here and ApplyTranslations never touches them, so they
        ' keep their text and the date of construction after a language change.
        MultiLineLabel.SetItems({
            New TitledLabelLine("TitledTextbox", "Text + password", "textbox", True),
            New TitledLabelLine("TitledDropdown", "Basic + buttoned", "dropdown", True),
            New TitledLabelLine("TitledDatePicker", DateTime.Today.ToString("dd.MM.yyyy"), "date", True)
        })

        ' Only rows are set here; ConfigureDataGridColumns, called from ApplyTranslations, builds
        ' the columns so their headers can be retranslated.
        SampleDataGrid.ItemsSource = New ObservableCollection(Of SampleRow) From {
            New SampleRow("TXT", "TitledTextbox", 2),
            New SampleRow("LBL", "TitledLabel", 3),
            New SampleRow("DRP", "TitledDropdown", 2),
            New SampleRow("DTE", "DateCardPicker", 1)
        }
    End Sub

    Private Sub SelectCurrentLanguage()
        IsApplyingLanguage = True
        Try
            ' FirstOrDefault gives Nothing when TranslationManager holds a language not in the
            ' list, which leads to the fallback below.
            LanguageDropdown.SelectedItem = Languages.FirstOrDefault(Function(item) item.Language = TranslationManager.CurrentLanguage)
            If LanguageDropdown.SelectedItem Is Nothing Then
                LanguageDropdown.SelectedItem = Languages.First()
                ' The fallback is also written to TranslationManager so it agrees with what the
                ' dropdown shows.
                TranslationManager.CurrentLanguage = Languages.First().Language
            End If
        Finally
            ' Finally clears the flag even if a selection handler throws, so later user changes
            ' still retranslate.
            IsApplyingLanguage = False
        End Try
    End Sub

    ''' <summary>
    ''' Prefers the dropdown's selection and falls back to TranslationManager only when no
    ''' LanguageOption is selected.
    ''' </summary>
    Private Function CurrentLanguage() As LanguageX
        Dim option_ = TryCast(LanguageDropdown.SelectedItem, LanguageOption)
        If option_ IsNot Nothing Then Return option_.Language
        Return TranslationManager.CurrentLanguage
    End Function

    ''' <summary>
    ''' Every caption in this window goes through this lookup; the argument is the source text
    ''' passed to TextTranslationData.Translate together with the current language.
    ''' </summary>
    Private Function Tr(sourceText As String) As String
        Return TextTranslationData.Translate(sourceText, CurrentLanguage())
    End Function

    ''' <summary>
    ''' Runs at construction and after every language change, so it must assign every translated
    ''' text itself; anything set only once elsewhere stays in its first language.
    ''' </summary>
    Private Sub ApplyTranslations()
        Title = Tr("Тест на контроли")
        WindowTitleText.Text = Tr("Тест на контроли")
        WindowSubtitleText.Text = Tr("Преглед и брза проверка на контролите во проектот")

        LanguageDropdown.Title = Tr("Јазик")

        InputSectionTitle.Text = Tr("Влезни контроли")
        InputSectionCaption.Text = Tr("Полиња за текст, лозинка, цел број и датум.")
        TextField.Title = Tr("Текст")
        PasswordField.Title = Tr("Лозинка")
        IntegerField.Title = Tr("Број")
        DateField.Title = Tr("Датум")

        SelectionSectionTitle.Text = Tr("Избор")
        SelectionSectionCaption.Text = Tr("Dropdown контроли со обичен и buttoned приказ.")
        BasicDropdown.Title = Tr("Контрола")
        ButtonedDropdown.Title = Tr("Со копче")

        DisplaySectionTitle.Text = Tr("Приказ")
        DisplaySectionCaption.Text = Tr("Label контроли за статичен и повеќереден приказ.")
        LabelField.Title = Tr("Салдо")
        ButtonedLabel.Title = Tr("Статус")

        PromptSectionTitle.Text = Tr("Дијалози")
        PromptSectionCaption.Text = Tr("Брза проверка на prompt контролите.")
        MessagePromptButton.Text = Tr("Порака")
        YesNoPromptButton.Text = Tr("Да / Не")
        IntegerPromptButton.Text = Tr("Цел број")

        NativeSectionTitle.Text = Tr("Табела")
        NativeSectionCaption.Text = Tr("Основна WPF табела за споредба со стилот на проектот.")
        ' Grid headers are plain strings held by the column objects, so the columns are rebuilt
        ' rather than updated.
        ConfigureDataGridColumns()

        ' Resets the status line, so any message from an earlier action is replaced after a
        ' language switch.
        StatusText.Text = Tr("Подготвено за тестирање.")
    End Sub

    Private Sub ConfigureDataGridColumns()
        ' Clearing first keeps repeated calls from adding a second set of three columns.
        SampleDataGrid.Columns.Clear()
        AddTextColumn(Tr("Шифра"), "Code", 90)
        AddTextColumn(Tr("Назив"), "Name", 220)
        AddTextColumn(Tr("Количина"), "Quantity", 90)
    End Sub

    ''' <summary>
    ''' Creates a new TextBlock style for each column with a fixed foreground brush, 8-unit
    ''' horizontal padding and vertical centring; bindingPath must name a property of SampleRow.
    ''' </summary>
    Private Sub AddTextColumn(header As String, bindingPath As String, width As Double)
        Dim style As New Style(GetType(TextBlock))
        style.Setters.Add(New Setter(TextBlock.ForegroundProperty, New SolidColorBrush(Color.FromRgb(&HF4, &HF7, &HFA))))
        style.Setters.Add(New Setter(TextBlock.PaddingProperty, New Thickness(8, 0, 8, 0)))
        ' VerticalAlignmentProperty is the FrameworkElement property that TextBlock inherits,
        ' reached unqualified through Window.
        style.Setters.Add(New Setter(VerticalAlignmentProperty, VerticalAlignment.Center))

        ' The Double width converts implicitly to a fixed DataGridLength, for example 90
        ' device-independent units.
        SampleDataGrid.Columns.Add(New DataGridTextColumn() With {
            .Header = header,
            .Binding = New System.Windows.Data.Binding(bindingPath),
            .Width = width,
            .ElementStyle = style
        })
    End Sub

    Private Sub LanguageDropdown_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim option_ = TryCast(LanguageDropdown.SelectedItem, LanguageOption)
        ' Ignores selection changes that leave no LanguageOption selected.
        If option_ Is Nothing Then Return

        TranslationManager.CurrentLanguage = option_.Language
        ' The language is stored even while IsApplyingLanguage is set; only the retranslation is
        ' skipped.
        If Not IsApplyingLanguage Then ApplyTranslations()
    End Sub

    Private Sub ButtonedDropdown_ButtonClicked(sender As Object, e As RoutedEventArgs)
        StatusText.Text = Tr("Кликнато е копчето на dropdown контролата.")
    End Sub

    Private Sub ButtonedDropdown_CheckedChanged(sender As Object, e As RoutedEventArgs)
        ' The null check covers the event firing before StatusText is connected, such as while
        ' InitializeComponent loads the XAML.
        If StatusText IsNot Nothing Then StatusText.Text = If(ButtonedDropdown.Checked, Tr("Checkbox е активен."), Tr("Checkbox е исклучен."))
    End Sub

    Private Sub ButtonedLabel_ButtonClicked(sender As Object, e As RoutedEventArgs)
        StatusText.Text = Tr("Кликнато е копчето на label контролата.")
    End Sub

    Private Sub MessagePromptButton_Click(sender As Object, e As RoutedEventArgs)
        ShowMessage(Tr("Ова е тест порака од формата за контроли."), Tr("Порака"), Tr("Во ред"))
        StatusText.Text = Tr("Прикажана е порака.")
    End Sub

    Private Sub YesNoPromptButton_Click(sender As Object, e As RoutedEventArgs)
        Dim result = AskYesNo(Tr("Дали контролата реагира правилно?"), Tr("Потврда"), Tr("Да"), Tr("Не"))
        ' Any result other than Да is reported as No.
        StatusText.Text = If(result = AskResult.Да, Tr("Избрано е Да."), Tr("Избрано е Не."))
    End Sub

    Private Sub IntegerPromptButton_Click(sender As Object, e As RoutedEventArgs)
        ' The field's current value is offered as the starting value; a result without a value
        ' means the prompt was cancelled, and the field is left unchanged.
        Dim result = AskInteger(Tr("Внеси тест цел број."), Tr("Цел број"), Tr("Во ред"), Tr("Откажи"), IntegerField.Value)
        If result.HasValue Then
            IntegerField.Value = result.Value
            ' The translated template must keep the {0} placeholder for String.Format to insert
            ' the number.
            StatusText.Text = String.Format(Tr("Внесен број: {0}"), result.Value)
        Else
            StatusText.Text = Tr("Внесувањето е откажано.")
        End If
    End Sub

    Private Sub Window_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Escape Then
            ' Preview events tunnel, so the window sees Escape before the focused control; marking
            ' it handled stops that control from also acting on it.
            e.Handled = True
            Close()
        End If
    End Sub

    Private Sub TitleBar_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        ' DragMove throws unless the left button is down, hence the state check.
        If e.ButtonState = MouseButtonState.Pressed Then DragMove()
    End Sub

    Private Sub MinimizeButton_Click(sender As Object, e As RoutedEventArgs)
        WindowState = WindowState.Minimized
    End Sub

    Private Sub CloseButton_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub

    Private NotInheritable Class LanguageOption
        Public ReadOnly Property Id As Integer
        Public ReadOnly Property Language As LanguageX
        Public ReadOnly Property Name As String

        Public Sub New(id As Integer, language As LanguageX, name As String)
            Me.Id = id
            Me.Language = language
            Me.Name = name
        End Sub
    End Class

    ''' <summary>
    ''' Code and Name are read through SelectedValuePath and DisplayMemberPath in the XAML.
    ''' </summary>
    Private NotInheritable Class SampleOption
        Public ReadOnly Property Code As String
        Public ReadOnly Property Name As String

        Public Sub New(code As String, name As String)
            Me.Code = code
            Me.Name = name
        End Sub
    End Class

    Private NotInheritable Class SampleRow
        ''' <summary>
        ''' Property names must match the binding paths Code, Name and Quantity used in
        ''' ConfigureDataGridColumns.
        ''' </summary>
        Public ReadOnly Property Code As String
        Public ReadOnly Property Name As String
        Public ReadOnly Property Quantity As Integer

        Public Sub New(code As String, name As String, quantity As Integer)
            Me.Code = code
            Me.Name = name
            Me.Quantity = quantity
        End Sub
    End Class
End Class
