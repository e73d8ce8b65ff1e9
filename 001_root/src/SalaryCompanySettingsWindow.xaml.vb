' Lets the user edit a company's tax number, PID and two salary code selections, writes them as
' internal settings and confirms the write by reading it back. The constructor fills both
' dropdowns before loading values, because LoadValues selects entries out of the lists that
' LoadDropdowns builds. Saving runs SaveValues, then SaveInternal once per key, then
' VerifySavedValues. The Company object and CompanyRow change only after that check passes.
' StorageKey picks the settings key both for the read-back and for the shared
' RefreshPersistedValues, which reloads the same four keys into a company.
Imports System.Data.Common
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports Newtonsoft.Json

Public Class SalaryCompanySettingsWindow

	''' <summary>
	''' Row being edited; its Parent_Company is the Company whose settings are read and written. It
	''' may be Nothing, which LoadValues tolerates and SaveValues rejects.
	''' </summary>
	Private ReadOnly CompanyRow As SalaryCompanyRow
	''' <summary>
	''' Sorted copies of the code lists made by ToList; SelectDropdownCode may insert an extra entry
	''' at index 0, so these lists, not the SalaryCodeLists sources, are the dropdowns' items.
	''' </summary>
	Private VidObvrznikEntries As List(Of SalaryCodeListEntry)
	Private VidObvrskaEntries As List(Of SalaryCodeListEntry)

	''' <summary>
	''' Last loaded or saved values, trimmed; they stay empty strings when there is no company.
	''' </summary>
	Private OriginalTaxNumber As String = ""
	Private OriginalPid As String = ""
	Private OriginalSifraVidObvrznik As String = ""
	Private OriginalSifraVidObvrska As String = ""

	Public Sub New(companyRow As SalaryCompanyRow)
		InitializeComponent()
		Me.CompanyRow = companyRow

		' LoadValues selects entries from the lists LoadDropdowns assigns, so this order is
		' required.
		LoadDropdowns()
		LoadValues()
	End Sub

	Private Sub LoadDropdowns()
		' Code is compared as text, so "10" sorts before "2".
		VidObvrznikEntries = SalaryCodeLists.VidObvrznici.OrderBy(Function(entry) entry.Code).ToList()
		VidObvrskaEntries = SalaryCodeLists.VidObvrski.OrderBy(Function(entry) entry.Code).ToList()

		SifraVidObvrznikDropdown.ItemsSource = VidObvrznikEntries
		SifraVidObvrskaDropdown.ItemsSource = VidObvrskaEntries
	End Sub

	Private Sub LoadValues()
		Dim company = CompanyRow?.Parent_Company

		' A blank short name, or a missing row, shows the fixed fallback text.
		CompanyNameText.Text =
			If(String.IsNullOrWhiteSpace(CompanyRow?.Short_Name), "Фирма", CompanyRow.Short_Name)

		If company Is Nothing Then
			Return
		End If

		OriginalTaxNumber = CleanText(company.Tax_Number)
		OriginalPid = CleanText(company.PID)
		' Precedence is the row's code, then the company's code, then the numeric field when above
		' zero. For example, a blank row code, an empty company code and
		' Type_of_Obligator_for_Settlement 4 yield "4", while 0 yields an empty code.
		OriginalSifraVidObvrznik =
			FirstNonEmpty(
				CompanyRow.SifraVidObvrznik,
				company.SifraVidObvrznik,
				If(company.Type_of_Obligator_for_Settlement > 0,
					company.Type_of_Obligator_for_Settlement.ToString(Globalization.CultureInfo.InvariantCulture),
					""))
		OriginalSifraVidObvrska =
			FirstNonEmpty(
				CompanyRow.SifraVidObvrska,
				company.SifraVidObvrska,
				If(company.Type_of_Obligation > 0,
					company.Type_of_Obligation.ToString(Globalization.CultureInfo.InvariantCulture),
					""))

		TaxNumberBox.Text = OriginalTaxNumber
		PidBox.Text = OriginalPid

		SelectDropdownCode(SifraVidObvrznikDropdown, VidObvrznikEntries, OriginalSifraVidObvrznik)
		SelectDropdownCode(SifraVidObvrskaDropdown, VidObvrskaEntries, OriginalSifraVidObvrska)
	End Sub

	Private Sub ChooseVidObvrznik_Click(sender As Object, e As RoutedEventArgs)
		' The picker opens on the dropdown's current code; a Nothing result (cancel or window
		' closed) leaves the dropdown as it was.
		Dim entry = ShowCodePicker("Вид обврзник", VidObvrznikEntries, SelectedCode(SifraVidObvrznikDropdown))
		If entry IsNot Nothing Then
			SifraVidObvrznikDropdown.SelectedItem = entry
		End If
	End Sub

	Private Sub ChooseVidObvrska_Click(sender As Object, e As RoutedEventArgs)
		Dim entry = ShowCodePicker("Вид обврска", VidObvrskaEntries, SelectedCode(SifraVidObvrskaDropdown))
		If entry IsNot Nothing Then
			SifraVidObvrskaDropdown.SelectedItem = entry
		End If
	End Sub

	''' <summary>
	''' Any exception from SaveValues, whether validation or verification, is shown in a message box
	''' and the window stays open.
	''' </summary>
	Private Sub SaveButton_Click(sender As Object, e As RoutedEventArgs)
		Try
			SaveValues()
			DialogResult = True
			Close()
		Catch ex As Exception
			MessageBox.Show(ex.Message, "Подесувања за плата", MessageBoxButton.OK, MessageBoxImage.Error)
		End Try
	End Sub

	Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs)
		DialogResult = False
		Close()
	End Sub

	''' <summary>
	''' Escape is handled in the tunneling preview phase, so it cancels the window before focused
	''' child controls get the key.
	''' </summary>
	Private Sub SalaryCompanySettingsWindow_PreviewKeyDown(sender As Object, e As Input.KeyEventArgs)
		If e.Key = Input.Key.Escape Then
			e.Handled = True
			DialogResult = False
			Close()
		End If
	End Sub

	Private Sub SaveValues()
		Dim company = CompanyRow?.Parent_Company
		' SaveValues can run even when LoadValues found no company, so that case is raised as an
		' error here.
		If company Is Nothing Then
			Throw New InvalidOperationException("Не е избрана фирма.")
		End If

		Dim taxNumber = CleanText(TaxNumberBox.Text)
		Dim pid = CleanText(PidBox.Text)
		Dim sifraVidObvrznik = SelectedCode(SifraVidObvrznikDropdown)
		Dim sifraVidObvrska = SelectedCode(SifraVidObvrskaDropdown)

		Dim missing As New List(Of String)
		' Either identifier on its own is enough, and only both blank is an error; each code is
		' required separately.
		If String.IsNullOrWhiteSpace(taxNumber) AndAlso String.IsNullOrWhiteSpace(pid) Then missing.Add("ЕДБ / даночен број или ПИД")
		If String.IsNullOrWhiteSpace(sifraVidObvrznik) Then missing.Add("Шифра вид обврзник")
		If String.IsNullOrWhiteSpace(sifraVidObvrska) Then missing.Add("Шифра вид обврска")

		' All missing fields are reported together, one bulleted line each, and nothing is
		' written.
		If missing.Count > 0 Then
			Throw New InvalidOperationException("Не може да се зачуваат празни подесувања:" & Environment.NewLine &
				String.Join(Environment.NewLine, missing.Select(Function(item) "• " & item)))
		End If

		' Keys are unprefixed names; SaveInternal and StorageKey add the company suffix where
		' needed.
		Dim values As New Dictionary(Of String, String) From {
			{"tax_number", taxNumber},
			{"pid", pid},
			{"type_of_obligator_for_settlement", sifraVidObvrznik},
			{"type_of_obligation", sifraVidObvrska}
		}

		For Each pair In values
			SaveInternal(company, pair.Key, pair.Value)
		Next

		' Verification runs before the in-memory objects change, so if it throws, Company and
		' CompanyRow keep their earlier values.
		VerifySavedValues(company, values)

		company.Tax_Number = taxNumber
		company.PID = pid
		company.SifraVidObvrznik = sifraVidObvrznik
		company.SifraVidObvrska = sifraVidObvrska

		Dim parsedNumber As Integer
		' A non-numeric code leaves the integer field unchanged here, whereas
		' RefreshPersistedValues sets it to 0.
		If Integer.TryParse(sifraVidObvrznik, parsedNumber) Then
			company.Type_of_Obligator_for_Settlement = parsedNumber
		End If
		If Integer.TryParse(sifraVidObvrska, parsedNumber) Then
			company.Type_of_Obligation = parsedNumber
		End If

		' The row's own codes are overwritten too, since LoadValues gives them precedence over the
		' company's.
		CompanyRow.SifraVidObvrznik = sifraVidObvrznik
		CompanyRow.SifraVidObvrska = sifraVidObvrska

		OriginalTaxNumber = taxNumber
		OriginalPid = pid
		OriginalSifraVidObvrznik = sifraVidObvrznik
		OriginalSifraVidObvrska = sifraVidObvrska
	End Sub

	''' <summary>
	''' Reloads the four stored settings into a company and its row. A key with no stored row leaves
	''' its fields untouched, and a missing company makes this return without doing anything.
	''' </summary>
	Friend Shared Sub RefreshPersistedValues(companyRow As SalaryCompanyRow)
		Dim company = companyRow?.Parent_Company
		If company Is Nothing Then Return

		Dim connection = company.Settings_Connection()
		If connection Is Nothing Then
			Throw New InvalidOperationException("Не е достапна конекцијата за поставките на фирмата.")
		End If

		Dim keys As String() = {"tax_number", "pid", "type_of_obligator_for_settlement", "type_of_obligation"}
		Dim storageKeys = keys.Select(Function(key) StorageKey(company, key)).ToList()
		' Single quotes are doubled for the SQL literal, so key a'b becomes 'a''b'.
		Dim inClause = String.Join(",", storageKeys.Select(Function(key) $"'{key.Replace("'", "''")}'"))
		' A Nothing result from Get_Records is parsed as an empty JSON array, and a Nothing
		' deserialization becomes an empty list on the next line.
		Dim rows = JsonConvert.DeserializeObject(Of List(Of System_Setting))(If(connection.Get_Records("my_settings", $"section = 'internal' and key0 in ({inClause})", "", ""), "[]"))
		If rows Is Nothing Then rows = New List(Of System_Setting)()

		Dim values As New Dictionary(Of String, String)(StringComparer.Ordinal)
		For Each key In keys
			Dim settingKey = StorageKey(company, key)
			' When several rows share a key, the one with the highest ID wins.
			Dim row = rows _
				.Where(Function(item) item IsNot Nothing AndAlso String.Equals(item.Key0, settingKey, StringComparison.Ordinal)) _
				.OrderByDescending(Function(item) item.ID) _
				.FirstOrDefault()
			If row IsNot Nothing Then
				values(key) = CleanText(row.Value)
			End If
		Next

		Dim value As String = Nothing
		If values.TryGetValue("tax_number", value) Then
			company.Tax_Number = value
		End If
		If values.TryGetValue("pid", value) Then
			company.PID = value
		End If
		If values.TryGetValue("type_of_obligator_for_settlement", value) Then
			company.SifraVidObvrznik = value
			companyRow.SifraVidObvrznik = value
			Dim number As Integer
			' A non-numeric stored code resets the integer field to 0.
			company.Type_of_Obligator_for_Settlement = If(Integer.TryParse(value, number), number, 0)
		End If
		If values.TryGetValue("type_of_obligation", value) Then
			company.SifraVidObvrska = value
			companyRow.SifraVidObvrska = value
			Dim number As Integer
			company.Type_of_Obligation = If(Integer.TryParse(value, number), number, 0)
		End If
	End Sub

	Private Shared Sub SaveInternal(company As Company, key As String, value As String)
		' Builds the same key as StorageKey. The two must stay in step, or VerifySavedValues would
		' look up keys that were never written.
		Dim storageKey = If(company.Login_Type IsNot Nothing AndAlso company.Login_Type.IsInternal, $"{key} / {company.ID}", key)
		company.Save_Internal_Settings(storageKey, If(value, ""))
	End Sub

	''' <summary>
	''' Reads back every saved key and throws on the first one whose newest row is absent or differs
	''' under exact ordinal comparison; Nothing and empty count as equal.
	''' </summary>
	Private Shared Sub VerifySavedValues(company As Company, values As IReadOnlyDictionary(Of String, String))
		Dim connection = company.Settings_Connection()
		If connection Is Nothing Then
			Throw New InvalidOperationException("Не е достапна конекцијата за поставките на фирмата.")
		End If

		Dim keys = values.Keys.Select(Function(key) StorageKey(company, key)).ToList()
		Dim inClause = String.Join(",", keys.Select(Function(key) $"'{key.Replace("'", "''")}'"))
		Dim rows = JsonConvert.DeserializeObject(Of List(Of System_Setting))(If(connection.Get_Records("my_settings", $"section = 'internal' and key0 in ({inClause})", "", ""), "[]"))
		If rows Is Nothing Then rows = New List(Of System_Setting)()

		For Each value In values
			Dim settingKey = StorageKey(company, value.Key)
			Dim row = rows _
				.Where(Function(item) item IsNot Nothing AndAlso String.Equals(item.Key0, settingKey, StringComparison.Ordinal)) _
				.OrderByDescending(Function(item) item.ID) _
				.FirstOrDefault()

			If row Is Nothing OrElse Not String.Equals(If(row.Value, ""), If(value.Value, ""), StringComparison.Ordinal) Then
				Throw New InvalidOperationException($"Не е потврдено зачувувањето на полето '{value.Key}'.")
			End If
		Next
	End Sub

	''' <summary>
	''' Internal logins get a per-company suffix, so key "pid" with company ID 7 becomes "pid / 7";
	''' otherwise the key is used as is.
	''' </summary>
	Private Shared Function StorageKey(company As Company, key As String) As String
		Return If(company.Login_Type IsNot Nothing AndAlso company.Login_Type.IsInternal, $"{key} / {company.ID}", key)
	End Function

	Private Shared Function CleanText(value As String) As String
		Return If(value, "").Trim()
	End Function

	''' <summary>
	''' Returns the first argument with non-whitespace content, trimmed; if every argument is blank
	''' or Nothing, it returns an empty string.
	''' </summary>
	Private Shared Function FirstNonEmpty(ParamArray values As String()) As String
		For Each value In values
			If Not String.IsNullOrWhiteSpace(value) Then Return value.Trim()
		Next
		Return ""
	End Function

	''' <summary>
	''' Gives an empty string when nothing, or an item that isn't an entry, is selected.
	''' </summary>
	Private Shared Function SelectedCode(dropdown As TitledDropdown) As String
		Dim entry = TryCast(dropdown.SelectedItem, SalaryCodeListEntry)
		Return If(entry IsNot Nothing, CleanText(entry.Code), "")
	End Function

	Private Shared Sub SelectDropdownCode(dropdown As TitledDropdown, entries As List(Of SalaryCodeListEntry), code As String)
		code = CleanText(code)

		If entries Is Nothing Then
			dropdown.SelectedItem = Nothing
			Return
		End If

		' Matching ignores case, so a stored "ab" selects entry "AB".
		Dim entry = entries.FirstOrDefault(Function(item) String.Equals(item.Code, code, StringComparison.OrdinalIgnoreCase))
		' A stored code missing from the list gets an entry built from it and placed at the top.
		' Saving without touching the dropdown then writes that code back unchanged.
		If entry Is Nothing AndAlso Not String.IsNullOrWhiteSpace(code) Then
			entry = New SalaryCodeListEntry(code, code, "")
			entries.Insert(0, entry)
			' A plain List raises no change notification, so ItemsSource is cleared and reassigned
			' to make the dropdown show the inserted entry.
			dropdown.ItemsSource = Nothing
			dropdown.ItemsSource = entries
		End If

		' An empty code with no matching entry clears the selection.
		dropdown.SelectedItem = entry
	End Sub

	''' <summary>
	''' Builds a modal picker in code and returns the chosen entry, or Nothing when it is cancelled
	''' or closed.
	''' </summary>
	Private Function ShowCodePicker(title As String, entries As List(Of SalaryCodeListEntry), currentCode As String) As SalaryCodeListEntry
		Dim selected As SalaryCodeListEntry = Nothing

		Dim pickerWindow As New Window With {
			.Title = title,
			.Owner = Me,
			.Width = 720,
			.Height = 500,
			.WindowStartupLocation = WindowStartupLocation.CenterOwner,
			.Background = New SolidColorBrush(Color.FromRgb(17, 26, 35)),
			.Foreground = Brushes.White
		}

		Dim root As New Grid With {.Margin = New Thickness(18)}
		root.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
		root.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(1, GridUnitType.Star)})
		root.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})

		Dim titleBlock As New TextBlock With {
			.Text = title,
			.FontSize = 20,
			.FontWeight = FontWeights.SemiBold,
			.Margin = New Thickness(0, 0, 0, 14)
		}
		Grid.SetRow(titleBlock, 0)
		root.Children.Add(titleBlock)

		Dim codeGrid As New DataGrid With {
			.ItemsSource = entries,
			.AutoGenerateColumns = False,
			.IsReadOnly = True,
			.SelectionMode = DataGridSelectionMode.Single,
			.SelectionUnit = DataGridSelectionUnit.FullRow,
			.Background = New SolidColorBrush(Color.FromRgb(16, 33, 49)),
			.Foreground = Brushes.White,
			.RowBackground = New SolidColorBrush(Color.FromRgb(16, 33, 49)),
			.AlternatingRowBackground = New SolidColorBrush(Color.FromRgb(19, 39, 59)),
			.BorderBrush = New SolidColorBrush(Color.FromRgb(37, 77, 104)),
			.GridLinesVisibility = DataGridGridLinesVisibility.Horizontal,
			.HorizontalGridLinesBrush = New SolidColorBrush(Color.FromRgb(23, 56, 75)),
			.ColumnHeaderHeight = 34,
			.RowHeight = 30,
			.HeadersVisibility = DataGridHeadersVisibility.Column,
			.RowHeaderWidth = 0
		}

		codeGrid.Columns.Add(New DataGridTextColumn With {
			.Header = "Шифра",
			.Binding = New System.Windows.Data.Binding("Code"),
			.Width = New DataGridLength(90)
		})
		codeGrid.Columns.Add(New DataGridTextColumn With {
			.Header = "Опис",
			.Binding = New System.Windows.Data.Binding("Description"),
			.Width = New DataGridLength(1, DataGridLengthUnitType.Star)
		})

		Grid.SetRow(codeGrid, 1)
		root.Children.Add(codeGrid)

		' Preselects the current code ignoring case, and falls back to the first row when the code
		' is blank or not found.
		If Not String.IsNullOrWhiteSpace(currentCode) Then
			codeGrid.SelectedItem = entries.FirstOrDefault(Function(x) String.Equals(x.Code, currentCode.Trim(), StringComparison.OrdinalIgnoreCase))
		End If
		If codeGrid.SelectedItem Is Nothing AndAlso entries.Count > 0 Then
			codeGrid.SelectedIndex = 0
		End If

		' Shared by double-click and the choose button. The captured local keeps the choice after
		' ShowDialog returns, and DialogResult is False when no row is selected.
		Dim chooseSelected = Sub()
			selected = TryCast(codeGrid.SelectedItem, SalaryCodeListEntry)
			pickerWindow.DialogResult = selected IsNot Nothing
			pickerWindow.Close()
		End Sub
		AddHandler codeGrid.MouseDoubleClick, Sub(sender, e) chooseSelected()

		Dim buttons As New StackPanel With {
			.Orientation = Orientation.Horizontal,
			.HorizontalAlignment = HorizontalAlignment.Right,
			.Margin = New Thickness(0, 14, 0, 0)
		}
		Dim chooseButton As New Button With {.Content = "Избери", .Width = 100, .Height = 35, .Margin = New Thickness(0, 0, 12, 0)}
		AddHandler chooseButton.Click, Sub(sender, e) chooseSelected()

		Dim cancelButton As New Button With {.Content = "Откажи", .Width = 100, .Height = 35}
		AddHandler cancelButton.Click, Sub(sender, e)
										   pickerWindow.DialogResult = False
										   pickerWindow.Close()
									   End Sub

		buttons.Children.Add(chooseButton)
		buttons.Children.Add(cancelButton)
		Grid.SetRow(buttons, 2)
		root.Children.Add(buttons)

		pickerWindow.Content = root
		' Blocks until one of the handlers, or the user, closes the window.
		pickerWindow.ShowDialog()

		Return selected
	End Function

End Class
