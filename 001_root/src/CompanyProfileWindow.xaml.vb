' A WPF dialog for editing a company profile: it fills text fields from a connection and its
' company record, shows a logo or initials, and sends the edited values in an update request.
' `_logoData` is the shared logo state: it is set when the fields are filled and replaced after a
' successful file pick. The preview, the save request and the local copy-back all read it. Saving
' runs `Get_Data` off the UI thread. Only after that succeeds are the values written back onto the
' in-memory connection and the dialog closed with `DialogResult` `True`.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Input
Imports System.Windows.Threading
Imports TranslateX

Partial Public Class CompanyProfileWindow
    Private ReadOnly _user As User
    Private ReadOnly _connection As User_Connection
    ''' <summary>
    ''' Holds the logo as base64 text, or whatever text the connection or company already stored; it
    ''' may be Nothing, which the save and copy-back turn into an empty string.
    ''' </summary>
    Private _logoData As String

    ''' <summary>
    ''' Translations run twice because the `Loaded` pass lets the visual-tree searches in
    ''' `ApplyTranslations` reach elements that are only present once the window has loaded. Focus
    ''' is queued at `Input` priority so it lands after the window is shown.
    ''' </summary>
    Public Sub New(user As User, connection As User_Connection)
        InitializeComponent()
        _user = user
        _connection = connection
        PopulateFields()
        ApplyTranslations()
        AddHandler Loaded, Sub()
            ApplyTranslations()
            Dispatcher.BeginInvoke(
                Sub() ShortNameBox.FocusContent(),
                DispatcherPriority.Input)
        End Sub
    End Sub

    ''' <summary>
    ''' Each field prefers the connection's value and falls back to the company's, while whole name,
    ''' number, PID and tax number come only from the company. For example, a connection phone of "
    ''' " and a company phone of "070" gives "070". With no connection, save is disabled, so neither
    ''' Enter nor the button can submit.
    ''' </summary>
    Private Sub PopulateFields()
        If _connection Is Nothing Then
            StatusText.Text = "Нема избрана компанија."
            SaveButton.IsEnabled = False
            Return
        End If

        ShortNameBox.Text = FirstText(_connection.Short_Name, _connection.Company?.Short_Name)
        WholeNameBox.Text = If(_connection.Company?.Whole_Name, String.Empty)
        PhoneBox.Text = FirstText(_connection.Phone, _connection.Company?.Phone)
        EmailBox.Text = FirstText(_connection.Mail, _connection.Company?.EMail)
        AddressBox.Text = FirstText(_connection.Address, _connection.Company?.Address)
        NumberBox.Text = If(_connection.Company?.Number, String.Empty)
        CityBox.Text = FirstText(_connection.City, _connection.Company?.City)
        PidBox.Text = If(_connection.Company?.PID, String.Empty)
        TaxNumberBox.Text = If(_connection.Company?.Tax_Number, String.Empty)
        _logoData = FirstText(_connection.Logo, _connection.Company?.Image_Data)

        ' Must follow the field fill, because the initials are read from the short and whole name
        ' boxes.
        UpdateLogoPreview()
    End Sub

    ''' <summary>
    ''' Labels are looked up by their source text. Two of the buttons are recognised only by
    ''' reference to a shared style object, and the logo caption only as the first `TextBlock` with
    ''' `FontSize` 15 other than the title. Changing that style or font size in the XAML stops the
    ''' text being translated.
    ''' </summary>
    Private Sub ApplyTranslations()
        Title = Tr("Компанија")
        WindowTitleText.Text = Tr("Компанија")

        ShortNameBox.Title = Tr("Назив")
        WholeNameBox.Title = Tr("Цел назив")
        PhoneBox.Title = Tr("Телефон")
        EmailBox.Title = Tr("Е-пошта")
        AddressBox.Title = Tr("Адреса")
        NumberBox.Title = Tr("Број")
        CityBox.Title = Tr("Град")
        PidBox.Title = Tr("Матичен број")
        TaxNumberBox.Title = Tr("Даночен број")

        SaveButton.Content = Tr("Зачувај")

        Dim selectLogoButtonStyle = TryCast(FindResource("ProfileSaveButtonStyle"), System.Windows.Style)
        Dim cancelButtonStyle = TryCast(FindResource("ProfileCancelButtonStyle"), System.Windows.Style)
        For Each childButton In FindVisualChildren(Of Button)(Me)
            If childButton Is SaveButton Then Continue For
            If cancelButtonStyle IsNot Nothing AndAlso childButton.Style Is cancelButtonStyle Then
                childButton.Content = Tr("Откажи")
            ElseIf selectLogoButtonStyle IsNot Nothing AndAlso childButton.Style Is selectLogoButtonStyle Then
                childButton.Content = Tr("Избери лого")
            End If
        Next

        For Each childTextBlock In FindVisualChildren(Of TextBlock)(Me)
            If childTextBlock Is WindowTitleText OrElse childTextBlock.FontSize <> 15 Then Continue For
            childTextBlock.Text = Tr("Лого")
            Exit For
        Next
    End Sub

    ''' <summary>
    ''' Reads the current language on every call, so calling `ApplyTranslations` again picks up a
    ''' language change.
    ''' </summary>
    Private Function Tr(sourceText As String) As String
        Return TextTranslationData.Translate(sourceText, TranslationManager.CurrentLanguage)
    End Function

    ''' <summary>
    ''' A depth-first, pre-order walk: matches nested inside other matches are yielded too, the
    ''' parent itself is never yielded, and a Nothing parent yields nothing.
    ''' </summary>
    Private Shared Iterator Function FindVisualChildren(Of T As DependencyObject)(parent As DependencyObject) As IEnumerable(Of T)
        If parent Is Nothing Then
            Return
        End If

        Dim childCount = VisualTreeHelper.GetChildrenCount(parent)
        For i = 0 To childCount - 1
            Dim child = VisualTreeHelper.GetChild(parent, i)
            Dim typedChild As T = TryCast(child, T)
            If typedChild IsNot Nothing Then
                Yield typedChild
            End If

            For Each descendant In FindVisualChildren(Of T)(child)
                Yield descendant
            Next
        Next
    End Function

    ''' <summary>
    ''' Handled in the preview phase so the focused field never receives the key. Escape closes the
    ''' dialog as cancelled, and Enter is consumed before it reaches the text box.
    ''' </summary>
    Private Sub Window_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Escape Then
            e.Handled = True
            DialogResult = False
            Return
        End If

        If e.Key = Key.Enter Then
            e.Handled = True
            MoveNextOrSave()
        End If
    End Sub

    ''' <summary>
    ''' Steps through a fixed field order. `IsKeyboardFocusWithin` is used because focus sits on an
    ''' element inside each field control rather than on the control itself.
    ''' </summary>
    Private Sub MoveNextOrSave()
        If ShortNameBox.IsKeyboardFocusWithin Then
            WholeNameBox.FocusContent()
            Return
        End If
        If WholeNameBox.IsKeyboardFocusWithin Then
            PhoneBox.FocusContent()
            Return
        End If
        If PhoneBox.IsKeyboardFocusWithin Then
            EmailBox.FocusContent()
            Return
        End If
        If EmailBox.IsKeyboardFocusWithin Then
            AddressBox.FocusContent()
            Return
        End If
        If AddressBox.IsKeyboardFocusWithin Then
            NumberBox.FocusContent()
            Return
        End If
        If NumberBox.IsKeyboardFocusWithin Then
            CityBox.FocusContent()
            Return
        End If
        If CityBox.IsKeyboardFocusWithin Then
            PidBox.FocusContent()
            Return
        End If
        If PidBox.IsKeyboardFocusWithin Then
            TaxNumberBox.FocusContent()
            Return
        End If

        ' Enter in the tax number box, or anywhere outside the listed fields, triggers save while
        ' the save button is enabled.
        If SaveButton.IsEnabled Then
            ' Raising `Click` reaches `SaveButton_Click` exactly as a mouse click would.
            SaveButton.RaiseEvent(New RoutedEventArgs(ButtonBase.ClickEvent))
        End If
    End Sub

    Private Sub TitleBar_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        ' A double click is not treated as a drag.
        If e.ClickCount <> 2 Then
            DragMove()
        End If
    End Sub

    Private Sub SelectLogoButton_Click(sender As Object, e As RoutedEventArgs)
        Dim dialog As New Microsoft.Win32.OpenFileDialog With {
            .Title = "Избери лого",
            .Filter = "Слики (*.png;*.jpg;*.jpeg;*.bmp)|*.png;*.jpg;*.jpeg;*.bmp|Сите фајлови (*.*)|*.*",
            .Multiselect = False
        }

        ' If the dialog is cancelled, the logo stays as it was.
        If Not dialog.ShowDialog(Me) Then
            Return
        End If

        Try
            ' If encoding throws, `_logoData` and the preview keep their previous values and only
            ' the status text changes.
            _logoData = EncodeImageFileToBase64(dialog.FileName)
            UpdateLogoPreview()
            StatusText.Text = ""
        Catch ex As Exception
            StatusText.Text = $"Логото не може да се прочита: {ex.Message}"
        End Try
    End Sub

    ''' <summary>
    ''' Called only after the server accepts the save, so the caller's connection object reflects
    ''' the new values. Whole name, number, PID and tax number have no place on the connection, so
    ''' they are kept only when `Company` exists.
    ''' </summary>
    Private Sub UpdateLocalConnection(shortName As String, wholeName As String, phone As String, email As String, address As String, number As String, city As String, pid As String, taxNumber As String)
        _connection.Short_Name = shortName
        _connection.Phone = phone
        _connection.Mail = email
        _connection.Address = address
        _connection.City = city
        _connection.Logo = If(_logoData, String.Empty)

        If _connection.Company IsNot Nothing Then
            _connection.Company.Short_Name = shortName
            _connection.Company.Whole_Name = wholeName
            _connection.Company.Phone = phone
            _connection.Company.EMail = email
            _connection.Company.Address = address
            _connection.Company.Number = number
            _connection.Company.City = city
            _connection.Company.PID = pid
            _connection.Company.Tax_Number = taxNumber
            _connection.Company.Image_Data = If(_logoData, String.Empty)
        End If
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs)
        DialogResult = False
    End Sub

    ''' <summary>
    ''' Initials come from the short name, then the whole name, then the connection's `Database`,
    ''' then a fixed one-letter fallback. The preview runs only when fields are filled and after a
    ''' logo pick, so typing does not refresh the initials.
    ''' </summary>
    Private Sub UpdateLogoPreview()
        Dim initialsSource = FirstText(ShortNameBox.Text, WholeNameBox.Text, _connection?.Database, "Ф")
        LogoInitialsText.Text = BuildInitials(initialsSource)

        Dim imageSource = CreateImageSource(_logoData)
        LogoImage.Source = imageSource
        ' Exactly one of image and initials is visible: the initials appear whenever the stored
        ' text is not a decodable image.
        LogoImage.Visibility = If(imageSource Is Nothing, Visibility.Collapsed, Visibility.Visible)
        LogoInitialsText.Visibility = If(imageSource Is Nothing, Visibility.Visible, Visibility.Collapsed)
    End Sub

    ''' <summary>
    ''' The image is decoded already scaled to 128 pixels wide, with height kept proportional, and
    ''' re-encoded as PNG. For example, a 1024×512 JPEG becomes a 128×64 PNG. `OnLoad` makes
    ''' `EndInit` read the whole file, so the file is not held open afterwards.
    ''' </summary>
    Private Shared Function EncodeImageFileToBase64(filePath As String) As String
        Dim bitmap = New BitmapImage()
        bitmap.BeginInit()
        bitmap.CacheOption = BitmapCacheOption.OnLoad
        bitmap.DecodePixelWidth = 128
        bitmap.UriSource = New Uri(filePath, UriKind.Absolute)
        bitmap.EndInit()
        bitmap.Freeze()

        Dim encoder = New PngBitmapEncoder()
        encoder.Frames.Add(BitmapFrame.Create(bitmap))
        Using ms = New MemoryStream()
            encoder.Save(ms)
            Return Convert.ToBase64String(ms.ToArray())
        End Using
    End Function

    ''' <summary>
    ''' Accepts plain base64 or a `data:` URI; everything up to the first comma is removed only when
    ''' the `data:` prefix is present. Any failure, such as bad base64 or bytes that are not an
    ''' image, returns Nothing so the preview falls back to initials.
    ''' </summary>
    Private Shared Function CreateImageSource(rawImage As String) As ImageSource
        If String.IsNullOrWhiteSpace(rawImage) Then
            Return Nothing
        End If

        Try
            Dim base64 = rawImage.Trim()
            Dim commaIndex = base64.IndexOf(","c)
            If base64.StartsWith("data:", StringComparison.OrdinalIgnoreCase) AndAlso commaIndex >= 0 Then
                base64 = base64.Substring(commaIndex + 1)
            End If
            Dim bytes = Convert.FromBase64String(base64.Replace(vbCr, String.Empty).Replace(vbLf, String.Empty).Trim())
            Using ms = New MemoryStream(bytes)
                Dim bitmap = New BitmapImage()
                bitmap.BeginInit()
                ' `OnLoad` is required because the `Using` block disposes the stream right after
                ' `EndInit`.
                bitmap.CacheOption = BitmapCacheOption.OnLoad
                bitmap.StreamSource = ms
                bitmap.EndInit()
                bitmap.Freeze()
                Return bitmap
            End Using
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the first value that is not null or whitespace, trimmed; with no such value, or no
    ''' arguments, it returns an empty string.
    ''' </summary>
    Private Shared Function FirstText(ParamArray values As String()) As String
        For Each value In values
            If Not String.IsNullOrWhiteSpace(value) Then
                Return value.Trim()
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Splits on spaces only. For example, "Acme Trade" gives "AT", "acme" gives "AC" and "x" gives
    ''' "X", while a blank value gives "--".
    ''' </summary>
    Private Shared Function BuildInitials(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then
            Return "--"
        End If

        Dim parts = value.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        If parts.Length >= 2 Then
            Return (parts(0).Substring(0, 1) & parts(1).Substring(0, 1)).ToUpperInvariant()
        End If

        Dim first = parts.FirstOrDefault()
        If String.IsNullOrWhiteSpace(first) Then
            first = value.Trim()
        End If
        Return If(first.Length = 1, first.Substring(0, 1).ToUpperInvariant(), first.Substring(0, 2).ToUpperInvariant())
    End Function

    ''' <summary>
    ''' An empty short name is rejected before anything is sent. The button stays disabled for the
    ''' whole request, which also blocks the Enter path because that checks `IsEnabled`. After a
    ''' success it is never re-enabled, since the dialog closes.
    ''' </summary>
    Private Async Sub SaveButton_Click(sender As Object, e As RoutedEventArgs)
        If _user Is Nothing OrElse _connection Is Nothing Then
            DialogResult = False
            Return
        End If

        Dim shortName = ShortNameBox.Text.Trim()
        Dim wholeName = WholeNameBox.Text.Trim()
        Dim phone = PhoneBox.Text.Trim()
        Dim email = EmailBox.Text.Trim()
        Dim address = AddressBox.Text.Trim()
        Dim number = NumberBox.Text.Trim()
        Dim city = CityBox.Text.Trim()
        Dim pid = PidBox.Text.Trim()
        Dim taxNumber = TaxNumberBox.Text.Trim()
        If String.IsNullOrWhiteSpace(shortName) Then
            StatusText.Text = "Називот на компанијата не смее да биде празен."
            Return
        End If

        SaveButton.IsEnabled = False
        StatusText.Text = "Се зачувува..."
        Try
            Dim dataIn = New Data_In(_user, Operation_Type.Update_Company) With {
                .Update_Company_Data = New Update_Company_Data With {
                    .Company_GUID = If(_connection.Company_ID, String.Empty),
                    .Company_Row_ID = _connection.Company_Row_ID,
                    .Short_Name = shortName,
                    .Whole_Name = wholeName,
                    .Phone = phone,
                    .Email = email,
                    .Address = address,
                    .Number = number,
                    .City = city,
                    .PID = pid,
                    .Tax_Number = taxNumber,
                    .Logo = If(_logoData, String.Empty)
                }
            }
            ' The `Await` moves the call onto a worker thread, and the rest of this method resumes
            ' on the UI thread, which is why it can still update controls.
            Dim dataOut = Await System.Threading.Tasks.Task.Run(Function() Get_Data(dataIn, ""))
            If dataOut Is Nothing OrElse dataOut.Success = False Then
                ' The server's message is shown when there is one; otherwise a fixed fallback text
                ' appears.
                StatusText.Text = If(dataOut Is Nothing OrElse String.IsNullOrWhiteSpace(dataOut.Message), "Компанијата не е зачувана.", dataOut.Message)
                SaveButton.IsEnabled = True
                Return
            End If

            UpdateLocalConnection(shortName, wholeName, phone, email, address, number, city, pid, taxNumber)
        Catch ex As Exception
            StatusText.Text = ex.Message
            SaveButton.IsEnabled = True
            Return
        End Try

        ' Setting `DialogResult` on a window that is no longer shown would throw, which matters if
        ' the window closed while the request was running.
        If IsVisible Then
            DialogResult = True
        End If
    End Sub
End Class
