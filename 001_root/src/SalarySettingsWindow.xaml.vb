' Hosts a dialog for editing seven decimal salary settings held in a SalaryActiveSettings object.
' The constructor builds the window, hooks keyboard navigation on each field, translates one field
' title and fills every field from the settings. Saving parses all fields first and writes them
' back into the same object only if every value is a valid non-negative number. It then sets
' DialogResult so the caller can tell a save from a cancel. Enter, Up and Down move between fields
' in the order given by SettingsFields, and Enter or Down on the last field saves.
Imports System.Globalization
Imports System.Windows.Input
Imports System.Windows.Threading

Partial Public Class SalarySettingsWindow
    ''' <summary>
    ''' Set once in the constructor. A successful save edits this same instance in place rather than
    ''' replacing it.
    ''' </summary>
    Public ReadOnly Property Settings As SalaryActiveSettings

    Public Sub New(settings As SalaryActiveSettings)
        InitializeComponent()
        ' A null argument falls back to default settings, so the rest of the window can assume
        ' Settings is never Nothing.
        Me.Settings = If(settings, SalaryActiveSettings.Defaults())
        ' Handlers are attached once here. SettingsFields returns the same controls every time, so
        ' each field gets one handler.
        InitializeFieldNavigation()
        ApplyTranslations()
        PopulateFields()
    End Sub

    Private Sub ApplyTranslations()
        MinimumContributionBaseTextBox.Title = Tr("Најниска основица за придонеси").ToUpperInvariant()
    End Sub

    Private Shared Function Tr(sourceText As String) As String
        Return TranslateX.TextTranslationData.Translate(sourceText, TranslateX.TranslationManager.CurrentLanguage)
    End Function

    Private Sub InitializeFieldNavigation()
        For Each field In SettingsFields()
            AddHandler field.PreviewKeyDown, AddressOf SettingsField_PreviewKeyDown
        Next
    End Sub

    ''' <summary>
    ''' Shows each value with at most two decimals, so 18.756 appears as "18.76". Saving without
    ''' edits then stores the rounded value.
    ''' </summary>
    Private Sub PopulateFields()
        PioRateTextBox.Text = FormatDecimal(Settings.PioRate)
        HealthRateTextBox.Text = FormatDecimal(Settings.HealthRate)
        EmploymentRateTextBox.Text = FormatDecimal(Settings.EmploymentRate)
        AdditionalHealthRateTextBox.Text = FormatDecimal(Settings.AdditionalHealthRate)
        MonthlyTaxExemptionTextBox.Text = FormatDecimal(Settings.MonthlyTaxExemption)
        MinimumContributionBaseTextBox.Text = FormatDecimal(Settings.MinimumContributionBase)
        PersonalTaxRateTextBox.Text = FormatDecimal(Settings.PersonalTaxRate)
        StatusTextBlock.Text = ""

        ' Queued at Input priority instead of run directly, so focus is set after the constructor
        ' returns and the window has processed its pending work.
        Dispatcher.BeginInvoke(New Action(Sub() PioRateTextBox.FocusContent()), DispatcherPriority.Input)
    End Sub

    ''' <summary>
    ''' Stops at the first field that fails, and its message is left in StatusTextBlock. No setting
    ''' is assigned until all seven parse, so a failed save leaves Settings unchanged.
    ''' </summary>
    Private Sub SaveButton_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim pio As Decimal
        Dim health As Decimal
        Dim employment As Decimal
        Dim additionalHealth As Decimal
        Dim exemption As Decimal
        Dim contributionBase As Decimal
        Dim personalTax As Decimal

        If Not ReadDecimal(PioRateTextBox.Text, pio, "ПРИДОНЕС ЗА ПИО") Then Return
        If Not ReadDecimal(HealthRateTextBox.Text, health, "ПРИДОНЕС ЗА ЗДРАВСТВО") Then Return
        If Not ReadDecimal(EmploymentRateTextBox.Text, employment, "ПРИДОНЕС ЗА ВРАБОТУВАЊЕ") Then Return
        If Not ReadDecimal(AdditionalHealthRateTextBox.Text, additionalHealth, "ДОПОЛНИТЕЛЕН ПРИДОНЕС ЗА ЗДРАВСТВЕНО ОСИГУРУВАЊЕ") Then Return
        If Not ReadDecimal(MonthlyTaxExemptionTextBox.Text, exemption, "ЛИЧНО ОСЛОБОДУВАЊЕ") Then Return
        If Not ReadDecimal(MinimumContributionBaseTextBox.Text, contributionBase, "НАЈНИСКА ОСНОВИЦА ЗА ПРИДОНЕСИ") Then Return
        If Not ReadDecimal(PersonalTaxRateTextBox.Text, personalTax, "ДАНОК НА ДОХОД") Then Return

        Settings.PioRate = pio
        Settings.HealthRate = health
        Settings.EmploymentRate = employment
        Settings.AdditionalHealthRate = additionalHealth
        Settings.MonthlyTaxExemption = exemption
        Settings.MinimumContributionBase = contributionBase
        Settings.PersonalTaxRate = personalTax
        Settings.Normalize()

        Me.DialogResult = True
        Me.Close()
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Me.DialogResult = False
        Me.Close()
    End Sub

    ''' <summary>
    ''' Spaces are removed and a comma becomes a dot, so "1 234,5" becomes "1234.5" and parses with
    ''' the invariant culture. If that fails, the dots are swapped back to commas and the text is
    ''' tried again with the mk-MK culture. Zero is accepted and any negative result is rejected.
    ''' </summary>
    Private Function ReadDecimal(text As String, ByRef value As Decimal, label As String) As Boolean
        Dim normalized = If(text, "").Trim().Replace(" ", "").Replace(","c, "."c)
        If Decimal.TryParse(normalized, NumberStyles.Number, CultureInfo.InvariantCulture, value) OrElse
           Decimal.TryParse(normalized.Replace("."c, ","c), NumberStyles.Number, CultureInfo.GetCultureInfo("mk-MK"), value) Then
            If value < 0 Then
                StatusTextBlock.Text = $"{label} не може да биде негативна вредност."
                Return False
            End If
            Return True
        End If

        StatusTextBlock.Text = $"Внесете валидна бројка за {label}."
        Return False
    End Function

    Private Shared Function FormatDecimal(value As Decimal) As String
        Return value.ToString("0.##", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' A double-click does not start DragMove; other left clicks drag the window.
    ''' </summary>
    Private Sub TitleBar_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        If e.ClickCount <> 2 Then
            DragMove()
        End If
    End Sub

    Private Sub SalarySettingsWindow_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Escape Then
            Me.DialogResult = False
            Me.Close()
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Escape on a field cancels the dialog the same way as the window-level handler.
    ''' </summary>
    Private Sub SettingsField_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        Select Case e.Key
            Case Key.Escape
                Me.DialogResult = False
                Me.Close()
                e.Handled = True

            Case Key.Enter, Key.Down
                If ReferenceEquals(sender, PersonalTaxRateTextBox) Then
                    ' Calls the save handler directly, so keyboard saving goes through the same
                    ' validation as the button.
                    SaveButton_Click(Me, New System.Windows.RoutedEventArgs())
                Else
                    ' Sender is cast to UIElement. If it is not one of the listed fields, IndexOf
                    ' returns -1 and focus does not move.
                    MoveToNextField(TryCast(sender, System.Windows.UIElement))
                End If

                e.Handled = True

            Case Key.Up
                MoveToPreviousField(TryCast(sender, System.Windows.UIElement))
                e.Handled = True
        End Select
    End Sub

    ''' <summary>
    ''' List order is the navigation order. A new list is built on each call.
    ''' </summary>
    Private Function SettingsFields() As List(Of TitledTextbox)
        Return New List(Of TitledTextbox) From {
            PioRateTextBox,
            HealthRateTextBox,
            EmploymentRateTextBox,
            AdditionalHealthRateTextBox,
            MonthlyTaxExemptionTextBox,
            MinimumContributionBaseTextBox,
            PersonalTaxRateTextBox
        }
    End Function

    Private Sub MoveToNextField(currentField As System.Windows.UIElement)
        Dim fields = SettingsFields().Cast(Of System.Windows.UIElement).ToList()
        Dim currentIndex = fields.IndexOf(currentField)

        ' On the last field nothing happens here, because that case is routed to save instead.
        If currentIndex >= 0 AndAlso currentIndex < fields.Count - 1 Then
            DirectCast(fields(currentIndex + 1), TitledTextbox).FocusContent()
        End If
    End Sub

    Private Sub MoveToPreviousField(currentField As System.Windows.UIElement)
        Dim fields = SettingsFields().Cast(Of System.Windows.UIElement).ToList()
        Dim currentIndex = fields.IndexOf(currentField)

        ' Up on the first field (index 0) leaves focus where it is.
        If currentIndex > 0 Then
            DirectCast(fields(currentIndex - 1), TitledTextbox).FocusContent()
        End If
    End Sub

End Class
