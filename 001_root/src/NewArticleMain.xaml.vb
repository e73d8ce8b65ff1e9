' Implements a window for entering a new article, either against a real company or, through the
' parameterless constructor, in a preview mode with a demo company that fills sample values and
' never saves. Purchase price, margin and sale price are linked: editing the purchase price or
' margin recomputes the sale price, and editing the sale price recomputes the margin. A shared
' flag stops these handlers from re-triggering each other. The article code is saved only when it
' came from F3; any other edit to the code discards it. Saving inserts the article, optionally
' stores its lot setting, reloads the company's article list, and exposes the reloaded entry
' through SavedArticle before closing.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls

Public Class NewArticleMain
    Private ReadOnly _company As Company
    Private ReadOnly _isPreviewMode As Boolean
    Private ReadOnly _initialName As String
    ''' <summary>
    ''' True while a handler is writing a calculated price field, so the TextChanged event this
    ''' raises is ignored instead of recalculating in the opposite direction.
    ''' </summary>
    Private _isUpdatingCalculatedFields As Boolean
    ''' <summary>
    ''' True only while CodeField holds a code produced by SetSystemCode (or the preview default);
    ''' SaveButton_Click sends a code only when this is set.
    ''' </summary>
    Private _codeGeneratedByF3 As Boolean
    ''' <summary>
    ''' Raised around SetSystemCode's own write to CodeField so that CodeField_TextChanged does not
    ''' clear the F3 flag.
    ''' </summary>
    Private _isSettingSystemCode As Boolean

    ''' <summary>
    ''' Assigned only after a successful save; it stays Nothing when the window is cancelled or
    ''' closed with Escape.
    ''' </summary>
    Public Property SavedArticle As Article

    Public Sub New()
        _company = CreatePreviewCompany()
        _isPreviewMode = True
        _initialName = String.Empty
        InitializeComponent()
        ConfigurePreviewWindow()
        InitializeForm()
    End Sub

    Public Sub New(company As Company)
        Me.New(company, String.Empty)
    End Sub

    ''' <summary>
    ''' A Nothing name is treated as empty and the name is trimmed, so a whitespace-only name is
    ''' later ignored by InitializeForm.
    ''' </summary>
    Public Sub New(company As Company, initialName As String)
        If company Is Nothing Then
            Throw New ArgumentNullException(NameOf(company))
        End If

        _company = company
        _initialName = If(initialName, String.Empty).Trim()
        InitializeComponent()
        InitializeForm()
    End Sub

    Private Sub InitializeForm()
        ' Handlers are attached before the fields are filled below, so those assignments already
        ' run the handlers; with PriceInField empty the parse fails and nothing is calculated.
        AddHandler PriceInField.TextChanged, AddressOf PriceInOrMargin_TextChanged
        AddHandler MarginField.TextChanged, AddressOf PriceInOrMargin_TextChanged
        AddHandler PriceOutField.TextChanged, AddressOf PriceOut_TextChanged
        AddHandler CodeField.TextChanged, AddressOf CodeField_TextChanged

        TaxField.ItemsSource = BuildTaxOptions()
        TaxField.DisplayMemberPath = "Label"
        SubtitleText.Text = GetCompanyDisplayName(_company)

        ' The article list is loaded here if missing, because SaveButton_Click calls Reload on it
        ' and SetSystemCode asks it for the next code.
        If Not _isPreviewMode AndAlso _company.Articles Is Nothing Then
            _company.Articles = New Articles(_company)
            _company.Articles.Reload(False)
        End If

        ' Assigning the code raises CodeField_TextChanged, which resets the F3 flag; the next line
        ' sets it explicitly afterwards.
        CodeField.Text = If(_isPreviewMode, "1", String.Empty)
        _codeGeneratedByF3 = _isPreviewMode
        UnitField.Text = String.Empty
        PriceInField.Text = String.Empty
        PriceOutField.Text = String.Empty
        MarginField.Text = "0"

        ' The default is 18% for tax-obligated companies. Otherwise the rate is 0% and the
        ' dropdown is disabled, which also removes it from Enter/Up navigation.
        If _company.Tax_Obligated Then
            SelectTaxValue(18)
        Else
            SelectTaxValue(0)
            TaxField.IsDropdownEnabled = False
        End If

        If _isPreviewMode Then
            NameField.Text = "Кафе 250гр"
            SupplierCodeField.Text = "SUP-7781"
            BarcodeField.Text = "5310001234567"
            UnitField.Text = "пар"
        End If

        If Not _isPreviewMode AndAlso Not String.IsNullOrWhiteSpace(_initialName) Then
            NameField.Text = _initialName
        End If

        ' Focus is set from the Loaded event because the name field cannot take focus before the
        ' window is shown.
        AddHandler Me.Loaded, AddressOf NewArticleMain_Loaded
    End Sub

    Private Sub ConfigurePreviewWindow()
        Me.Owner = Nothing
        Me.ShowInTaskbar = True
        Me.WindowStartupLocation = WindowStartupLocation.CenterScreen
    End Sub

    Private Sub TitleBar_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs)
        If e.ButtonState = Input.MouseButtonState.Pressed Then
            Me.DragMove()
        End If
    End Sub

    Private Sub CloseButton_Click(sender As Object, e As RoutedEventArgs)
        CloseWindow(False)
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs)
        CloseWindow(False)
    End Sub

    Private Sub PriceInOrMargin_TextChanged(sender As Object, e As TextChangedEventArgs)
        If _isUpdatingCalculatedFields Then Exit Sub

        Dim priceIn As Decimal
        Dim margin As Decimal
        If TryGetDecimal(PriceInField.Text, priceIn) AndAlso TryGetDecimal(MarginField.Text, margin) Then
            _isUpdatingCalculatedFields = True
            ' Sale price is purchase price plus the margin percentage; for example 100 with margin
            ' 20 gives 100 + 20 = 120, formatted with at most two decimals in the current culture.
            PriceOutField.Text = (priceIn + (priceIn * margin / 100D)).ToString("0.##", CultureInfo.CurrentCulture)
            _isUpdatingCalculatedFields = False
        End If
    End Sub

    Private Sub PriceOut_TextChanged(sender As Object, e As TextChangedEventArgs)
        If _isUpdatingCalculatedFields Then Exit Sub

        Dim priceIn As Decimal
        Dim priceOut As Decimal
        ' A zero purchase price is skipped to avoid dividing by zero. For example, purchase 80 and
        ' sale 100 give (100 / 80) × 100 − 100 = 25.
        If TryGetDecimal(PriceInField.Text, priceIn) AndAlso priceIn <> 0D AndAlso TryGetDecimal(PriceOutField.Text, priceOut) Then
            _isUpdatingCalculatedFields = True
            MarginField.Text = (((priceOut / priceIn) * 100D) - 100D).ToString("0.##", CultureInfo.CurrentCulture)
            _isUpdatingCalculatedFields = False
        End If
    End Sub

    ''' <summary>
    ''' Validation failures are thrown and caught at the end, so every error, including a missing
    ''' name, ends up in StatusText and the window stays open.
    ''' </summary>
    Private Sub SaveButton_Click(sender As Object, e As RoutedEventArgs)
        Try
            StatusText.Text = String.Empty

            If _isPreviewMode Then
                StatusText.Text = "Preview mode: формата е стартувана за тестирање на изгледот."
                Exit Sub
            End If

            Dim name As String = NameField.Text.Trim()
            If String.IsNullOrWhiteSpace(name) Then
                Throw New InvalidOperationException("Внеси назив на артикл.")
            End If

            Dim code As Integer?
            Dim parsedCode As Integer
            ' The code stays Nothing when it was typed by hand or does not parse as an integer.
            If _codeGeneratedByF3 AndAlso Integer.TryParse(CodeField.Text.Trim(), NumberStyles.Integer, CultureInfo.CurrentCulture, parsedCode) Then
                code = parsedCode
            End If

            ' Empty or unparseable prices are saved as 0 rather than rejected.
            Dim priceIn As Decimal
            If Not TryGetDecimal(PriceInField.Text, priceIn) Then
                priceIn = 0D
            End If

            Dim priceOut As Decimal
            If Not TryGetDecimal(PriceOutField.Text, priceOut) Then
                priceOut = 0D
            End If

            ' The same selected rate is used for both purchase and sale tax; with no selection it
            ' is 0.
            Dim taxValue As Integer = 0
            Dim selectedTax As TaxOption = TryCast(TaxField.SelectedItem, TaxOption)

            If selectedTax IsNot Nothing Then
                taxValue = selectedTax.Value
            End If

            Dim newArticle As New Article(_company) With {
                .Name = name,
                .Code = code,
                .Supplier_Code = SupplierCodeField.Text.Trim(),
                .Barcode = BarcodeField.Text.Trim(),
                .Unit = UnitField.Text.Trim(),
                .Price_In = priceIn,
                .Price_Out = priceOut,
                .Tax_In = taxValue,
                .Tax_Out = taxValue,
                .Peaces_In_Packet = 0D,
                .DW = 0D,
                .DX = 0D,
                .DY = 0D,
                .DZ = 0D,
                .Group_ID = 0,
                .Is_Home_Made = False,
                .Lot_Enabled = LotEnabledCheckBox.IsChecked.GetValueOrDefault(),
                .Is_Service = False,
                .Is_Repro = False,
                .Min_Quantity = 0D
            }

            ' The returned ID is used both for the lot setting and for finding the article after
            ' the reload.
            Dim newArticleId As Integer = newArticle.InserNew(_company)

            If newArticle.Lot_Enabled.GetValueOrDefault(False) Then
                _company.SaveArticleLotSetting(newArticleId, True)
            End If

            ' The list is reloaded and searched by the new ID; if the entry is not found, an
            ' exception is thrown that the catch below shows as a status message.
            _company.Articles.Reload(True)

            Dim foundArticle As Article = _company.Articles.List.FirstOrDefault(Function(item) item.ID = newArticleId)
            If foundArticle Is Nothing Then
                Throw New InvalidOperationException("Новиот артикл не е пронајден во базата по зачувувањето.")
            End If

            ' The company and lot flag from the inserted object are copied onto the reloaded entry
            ' before it is handed to the caller.
            foundArticle.XX = _company
            foundArticle.Lot_Enabled = newArticle.Lot_Enabled
            Me.SavedArticle = foundArticle
            CloseWindow(True)
        Catch ex As Exception
            ' The check is a case-insensitive substring match on the exception message, so only
            ' errors whose text contains "Duplicate entry" get the code/barcode hint.
            If ex.Message.IndexOf("Duplicate entry", StringComparison.OrdinalIgnoreCase) >= 0 Then
                StatusText.Text = "Дупликат вредност. Провери шифра или баркод."
            Else
                StatusText.Text = ex.Message
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Nothing is treated as empty, which fails to parse. NumberStyles.Number accepts a sign and
    ''' the current culture's group and decimal separators.
    ''' </summary>
    Private Shared Function TryGetDecimal(text As String, ByRef value As Decimal) As Boolean
        Return Decimal.TryParse((If(text, String.Empty)).Trim(), NumberStyles.Number, CultureInfo.CurrentCulture, value)
    End Function

    Private Sub CodeField_TextChanged(sender As Object, e As TextChangedEventArgs)
        If _isSettingSystemCode Then Exit Sub
        ' Outside preview mode, any code change not made by SetSystemCode marks the code as typed
        ' by hand, so it is not saved.
        _codeGeneratedByF3 = _isPreviewMode
    End Sub

    ''' <summary>
    ''' DialogResult is set only when the window has an owner; otherwise the window closes plainly
    ''' and the result is discarded.
    ''' </summary>
    Private Sub CloseWindow(result As Boolean?)
        If Me.Owner IsNot Nothing Then
            Me.DialogResult = result
        Else
            Me.Close()
        End If
    End Sub

    Private Sub NewArticleMain_Loaded(sender As Object, e As RoutedEventArgs)
        ' Deferring to Input priority lets the window finish loading before the name field takes
        ' focus.
        Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Input, CType(Sub()
                                                                                             NameField.FocusContent()
                                                                                         End Sub, Action))
    End Sub

    ''' <summary>
    ''' F3 only acts in CodeField. Enter moves to the next control and Up to the previous one; Enter
    ''' on the last control saves instead. Up on the first control does nothing.
    ''' </summary>
    Private Sub InputControl_PreviewKeyDown(sender As Object, e As Input.KeyEventArgs)
        If e.Key = Input.Key.F3 AndAlso sender Is CodeField Then
            SetSystemCode()
            e.Handled = True
            Exit Sub
        End If

        If e.Key <> Input.Key.Enter AndAlso e.Key <> Input.Key.Up Then Exit Sub

        Dim controls As List(Of Object) = GetNavigationControls()
        Dim currentIndex As Integer = controls.IndexOf(sender)
        ' Controls outside the navigation list, such as the lot checkbox, are left to default key
        ' handling.
        If currentIndex < 0 Then Exit Sub

        Dim nextIndex As Integer = If(e.Key = Input.Key.Enter, currentIndex + 1, currentIndex - 1)

        If e.Key = Input.Key.Enter AndAlso currentIndex = controls.Count - 1 Then
            SaveButton_Click(Me, New RoutedEventArgs())
            e.Handled = True
            Exit Sub
        End If

        If nextIndex < 0 OrElse nextIndex >= controls.Count Then Exit Sub

        FocusNavigationTarget(controls(nextIndex))
        e.Handled = True
    End Sub

    Private Sub SetSystemCode()
        If _isPreviewMode Then Exit Sub

        If _company.Articles Is Nothing Then
            _company.Articles = New Articles(_company)
            _company.Articles.Reload(False)
        End If

        _isSettingSystemCode = True
        ' The flag is raised only around this assignment and the F3 flag is set afterwards, so the
        ' generated code survives its own TextChanged event.
        CodeField.Text = _company.Articles.Get_Next_Code().ToString(CultureInfo.InvariantCulture)
        _isSettingSystemCode = False
        _codeGeneratedByF3 = True
        CodeField.FocusContent()
    End Sub

    Private Sub Window_PreviewKeyDown(sender As Object, e As Input.KeyEventArgs)
        If e.Key = Input.Key.Escape Then
            CloseWindow(False)
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' The order here defines Enter/Up navigation. When the tax dropdown is enabled it is inserted
    ''' at index 5, giving Name, Code, SupplierCode, Unit, Barcode, Tax, PriceIn, Margin, PriceOut.
    ''' </summary>
    Private Function GetNavigationControls() As List(Of Object)
        Dim controls As New List(Of Object) From {
            NameField,
            CodeField,
            SupplierCodeField,
            UnitField,
            BarcodeField,
            PriceInField,
            MarginField,
            PriceOutField
        }

        If TaxField.IsDropdownEnabled Then
            controls.Insert(5, TaxField)
        End If

        Return controls
    End Function

    ''' <summary>
    ''' Targets that are neither a titled textbox nor a titled dropdown are ignored.
    ''' </summary>
    Private Shared Sub FocusNavigationTarget(target As Object)
        Dim textboxTarget As TitledTextbox = TryCast(target, TitledTextbox)
        If textboxTarget IsNot Nothing Then
            textboxTarget.FocusContent()
            Exit Sub
        End If

        Dim dropdownTarget As TitledDropdown = TryCast(target, TitledDropdown)
        If dropdownTarget IsNot Nothing Then
            dropdownTarget.FocusDropdown()
        End If
    End Sub

    Private Shared Function BuildTaxOptions() As List(Of TaxOption)
        Return New List(Of TaxOption) From {
            New TaxOption With {.Label = "0%", .Value = 0},
            New TaxOption With {.Label = "5%", .Value = 5},
            New TaxOption With {.Label = "10%", .Value = 10},
            New TaxOption With {.Label = "18%", .Value = 18}
        }
    End Function

    ''' <summary>
    ''' Matches by numeric value and leaves the selection unchanged when no option matches;
    ''' ItemsSource must already be assigned, as InitializeForm does before calling it.
    ''' </summary>
    Private Sub SelectTaxValue(value As Integer)
        Dim items As IEnumerable(Of TaxOption) = TryCast(TaxField.ItemsSource, IEnumerable(Of TaxOption))
        If items Is Nothing Then Exit Sub

        For Each item As TaxOption In items
            If item.Value = value Then
                TaxField.SelectedItem = item
                Exit Sub
            End If
        Next
    End Sub

    Private Shared Function CreatePreviewCompany() As Company
        Return New Company With {
            .Short_Name = "Demo Trade",
            .Title = "Demo Trade",
            .Tax_Obligated = True
        }
    End Function

    ''' <summary>
    ''' Fallback order is Title, then Short_Name, then Whole_Name, skipping blank values.
    ''' </summary>
    Private Shared Function GetCompanyDisplayName(company As Company) As String
        If company Is Nothing Then Return String.Empty
        If Not String.IsNullOrWhiteSpace(company.Title) Then Return company.Title
        If Not String.IsNullOrWhiteSpace(company.Short_Name) Then Return company.Short_Name
        If Not String.IsNullOrWhiteSpace(company.Whole_Name) Then Return company.Whole_Name
        Return String.Empty
    End Function

    ''' <summary>
    ''' Label is displayed through DisplayMemberPath, while Value is the integer rate stored as both
    ''' purchase and sale tax.
    ''' </summary>
    Private NotInheritable Class TaxOption
        Public Property Label As String = String.Empty
        Public Property Value As Integer
    End Class
End Class
