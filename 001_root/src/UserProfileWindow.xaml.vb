' Edits the signed-in user's profile in a dialog: the constructor fills a fixed list of languages,
' copies the user's fields into the text boxes and translates every label. Picking a language
' retranslates the window at once and updates the shared TranslationManager language. The Save
' button sends all edited values through Get_Data on a worker thread, and only after it reports
' success are they copied back onto the User object. Profile images are kept as a base64 PNG
' string in _imageData, and a preview shows either that image or initials taken from the name
' fields.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading
Imports TranslateX

Public Class UserProfileWindow

    ''' <summary>
    ''' Pairs the numeric Language_ID stored on the user with the LanguageX value used for
    ''' translation; ToString returns the native name so the dropdown shows readable text.
    ''' </summary>
    Private NotInheritable Class LanguageOption

        Public Sub New(id As Integer, language As LanguageX, name As String)
            Me.Id = id
            Me.Language = language
            Me.Name = name
        End Sub

        Public ReadOnly Property Id As Integer
        Public ReadOnly Property Language As LanguageX
        Public ReadOnly Property Name As String

        Public Overrides Function ToString() As String
            Return Me.Name
        End Function
    End Class

    Private ReadOnly _user As User
    ''' <summary>
    ''' Fixed order; the first entry (Id 1) is the fallback when a stored id matches no option.
    ''' </summary>
    Private ReadOnly _languages As List(Of LanguageOption)
    ''' <summary>
    ''' Base64 PNG or data-URI text; it stays empty rather than Nothing once PopulateFields has run
    ''' for a real user.
    ''' </summary>
    Private _imageData As String
    ''' <summary>
    ''' Raised only while SelectLanguageById sets the selection in code, so the SelectionChanged
    ''' handler can tell that from a choice made by the user.
    ''' </summary>
    Private _isApplyingLanguage As Boolean

    Public Sub New(user As User)
        Me.InitializeComponent()
        _user = user
        _languages = CreateLanguageOptions()
        ' ItemsSource and the SelectionChanged handler must be set before PopulateFields, because
        ' selecting the stored language there raises the handler, which sets the global language
        ' and translates the labels.
        Me.LanguageDropdown.ItemsSource = Me._languages
        Me.LanguageDropdown.ComboBox.ItemTemplate = CType(Me.FindResource("ProfileLanguageOptionTemplate"), DataTemplate)
        AddHandler Me.LanguageDropdown.ComboBox.SelectionChanged, AddressOf Me.LanguageDropdown_SelectionChanged
        PopulateFields()
        ' Still needed after PopulateFields: with no user, no selection is made, so the handler
        ' never runs and the labels would stay untranslated.
        ApplyTranslations()
        ' Deferred to Input priority so focus is set after the window has loaded and laid out its
        ' controls.
        AddHandler Me.Loaded, Sub() Dispatcher.BeginInvoke(Sub() Me.NameBox.FocusContent(), DispatcherPriority.Input)
    End Sub

    Private Sub PopulateFields()
        If _user Is Nothing Then
            ' With no selection yet, Tr falls back to TranslationManager.CurrentLanguage.
            Me.StatusText.Text = Tr("Нема најавен корисник.")
            Me.SaveButton.IsEnabled = False
            Return
        End If

        Me.NameBox.Text = If(_user.Name, String.Empty)
        Me.SurnameBox.Text = If(_user.Surname, String.Empty)
        Me.PhoneBox.Text = If(_user.Phone, String.Empty)
        Me.EmailBox.Text = If(_user.EMail, String.Empty)
        Me.UsernameBox.Text = If(_user.Username, String.Empty)
        ' A missing Language_ID is treated as 1.
        SelectLanguageById(If(_user.Language_ID, 1))
        _imageData = If(_user.Image_Data, String.Empty)
        ' Must follow the text box assignments, since the initials are read from those boxes.
        UpdateImagePreview()
    End Sub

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

    ''' <summary>
    ''' Any id with no matching option (for example 0 or 99) selects the first option instead, so
    ''' the dropdown is never left empty for a loaded user.
    ''' </summary>
    Private Sub SelectLanguageById(languageId As Integer)
        _isApplyingLanguage = True
        Try
            Me.LanguageDropdown.SelectedItem = _languages.FirstOrDefault(Function(item) item.Id = languageId)
            If Me.LanguageDropdown.SelectedItem Is Nothing Then
                Me.LanguageDropdown.SelectedItem = _languages.First()
            End If
        Finally
            ' Reset in Finally so a failed selection cannot leave later user choices ignored.
            _isApplyingLanguage = False
        End Try
    End Sub

    Private Function SelectedLanguageOption() As LanguageOption
        Return TryCast(Me.LanguageDropdown.SelectedItem, LanguageOption)
    End Function

    ''' <summary>
    ''' Retranslates for every selection change, but writes Language_ID onto the user only for
    ''' changes made by the user.
    ''' </summary>
    Private Sub LanguageDropdown_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim selectedLanguage As LanguageOption = SelectedLanguageOption()
        If selectedLanguage IsNot Nothing Then
            TranslationManager.CurrentLanguage = selectedLanguage.Language
            ApplyTranslations()
            If Not _isApplyingLanguage AndAlso _user IsNot Nothing Then
                _user.Language_ID = selectedLanguage.Id
            End If
        End If
    End Sub

    Private Sub ApplyTranslations()
        Dim language As LanguageX = CurrentLanguage()
        Me.Title = TextTranslationData.Translate("Корисник", language)
        Me.WindowTitleText.Text = TextTranslationData.Translate("Корисник", language)
        Me.ImageLabelText.Text = TextTranslationData.Translate("Слика", language)
        Me.SelectImageButton.Content = TextTranslationData.Translate("Избери слика", language)
        Me.NameBox.Title = TextTranslationData.Translate("Име", language)
        Me.SurnameBox.Title = TextTranslationData.Translate("Презиме", language)
        Me.PhoneBox.Title = TextTranslationData.Translate("Телефон", language)
        Me.EmailBox.Title = TextTranslationData.Translate("Е-пошта", language)
        Me.UsernameBox.Title = TextTranslationData.Translate("Корисничко име", language)
        Me.LanguageDropdown.Title = TextTranslationData.Translate("Јазик", language)
        Me.SaveButton.Content = TextTranslationData.Translate("Зачувај", language)
        Me.CancelButton.Content = TextTranslationData.Translate("Откажи", language)
    End Sub

    ''' <summary>
    ''' Prefers the dropdown's choice so labels follow it before anything is saved.
    ''' </summary>
    Private Function CurrentLanguage() As LanguageX
        Dim selectedLanguage As LanguageOption = SelectedLanguageOption()
        If selectedLanguage IsNot Nothing Then Return selectedLanguage.Language
        Return TranslationManager.CurrentLanguage
    End Function

    Private Function Tr(sourceText As String) As String
        Return TextTranslationData.Translate(sourceText, CurrentLanguage())
    End Function

    Private Sub Window_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Escape Then
            e.Handled = True
            Me.DialogResult = False
        ElseIf e.Key = Key.Enter Then
            e.Handled = True
            MoveNextOrSave()
        End If
    End Sub

    Private Sub MoveNextOrSave()
        If Me.NameBox.IsKeyboardFocusWithin Then
            Me.SurnameBox.FocusContent()
        ElseIf Me.SurnameBox.IsKeyboardFocusWithin Then
            Me.PhoneBox.FocusContent()
        ElseIf Me.PhoneBox.IsKeyboardFocusWithin Then
            Me.EmailBox.FocusContent()
        ElseIf Me.EmailBox.IsKeyboardFocusWithin Then
            Me.UsernameBox.FocusContent()
        ElseIf Me.UsernameBox.IsKeyboardFocusWithin Then
            Me.LanguageDropdown.FocusDropdown()
        Else
            ' The enabled check stops Enter from starting a second save while one is running,
            ' because SaveButton_Click disables the button first.
            If Me.SaveButton.IsEnabled Then
                Me.SaveButton.RaiseEvent(New RoutedEventArgs(Button.ClickEvent))
            End If
        End If
    End Sub

    Private Sub TitleBar_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        ' Double-clicks are left out because DragMove must be called while the left button is
        ' pressed.
        If e.ClickCount <> 2 Then
            DragMove()
        End If
    End Sub

    Private Sub SelectImageButton_Click(sender As Object, e As RoutedEventArgs)
        Dim dialog As New Microsoft.Win32.OpenFileDialog()
        dialog.Title = Tr("Избери слика")
        dialog.Filter = $"{Tr("Слики")} (*.png;*.jpg;*.jpeg;*.bmp)|*.png;*.jpg;*.jpeg;*.bmp|{Tr("Сите фајлови")} (*.*)|*.*"
        dialog.Multiselect = False
        If Not dialog.ShowDialog(Me) Then Return

        Try
            ' If decoding fails, the previous _imageData and preview are kept and only the status
            ' text changes.
            _imageData = EncodeImageFileToBase64(dialog.FileName)
            UpdateImagePreview()
            Me.StatusText.Text = String.Empty
        Catch ex As Exception
            Me.StatusText.Text = $"{Tr("Сликата не може да се прочита")}: {ex.Message}"
        End Try
    End Sub

    Private Async Sub SaveButton_Click(sender As Object, e As RoutedEventArgs)
        If _user Is Nothing Then
            Me.DialogResult = False
            Return
        End If

        Dim name As String = Me.NameBox.Text.Trim()
        Dim surname As String = Me.SurnameBox.Text.Trim()
        Dim phone As String = Me.PhoneBox.Text.Trim()
        Dim eMail As String = Me.EmailBox.Text.Trim()
        Dim username As String = Me.UsernameBox.Text.Trim()
        Dim selectedLanguage As LanguageOption = SelectedLanguageOption()
        ' Falls back to the stored id, then to 1, when the dropdown has no usable selection.
        Dim languageId As Integer = If(selectedLanguage Is Nothing, If(_user.Language_ID, 1), selectedLanguage.Id)

        ' Only the username is required; the other fields may be saved empty.
        If String.IsNullOrWhiteSpace(username) Then
            Me.StatusText.Text = Tr("Корисничкото име не смее да биде празно.")
            Return
        End If

        Me.SaveButton.IsEnabled = False
        Me.StatusText.Text = Tr("Се зачувува...")

        Try
            Dim input As New Data_In(_user, Operation_Type.Update_User) With {
                .Update_User_Data = New Update_User_Data() With {
                    .Name = name,
                    .Surname = surname,
                    .Phone = phone,
                    .Email = eMail,
                    .Username = username,
                    .Language_ID = languageId,
                    .Profile_Picture = If(_imageData, String.Empty)
                }
            }
            ' Runs off the UI thread; after Await the code resumes on the UI thread, so the
            ' controls below can be updated directly.
            Dim result As Data_Out = Await Task.Run(Function() Get_Data(input, ""))

            ' A missing result and an unsuccessful one are handled alike: the button is enabled
            ' again for a retry and the User object is left unchanged.
            If result Is Nothing OrElse result.Success = False Then
                Me.StatusText.Text = If(result Is Nothing OrElse String.IsNullOrWhiteSpace(result.Message), Tr("Корисникот не е зачуван."), result.Message)
                Me.SaveButton.IsEnabled = True
                Return
            End If

            ' The user is changed only after the save succeeds, so a failed save leaves the
            ' caller's object as it was.
            _user.Name = name
            _user.Surname = surname
            _user.Phone = phone
            _user.EMail = eMail
            _user.Username = username
            _user.Language_ID = languageId
            _user.Image_Data = If(_imageData, String.Empty)

            If selectedLanguage IsNot Nothing Then
                TranslationManager.CurrentLanguage = selectedLanguage.Language
            End If
        Catch ex As Exception
            Me.StatusText.Text = ex.Message
            Me.SaveButton.IsEnabled = True
            Return
        End Try

        ' Skipped if the window was closed during the await, since DialogResult can only be set on
        ' a dialog that is still shown.
        If Me.IsVisible Then
            Me.DialogResult = True
        End If
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = False
    End Sub

    Private Sub UpdateImagePreview()
        ' Name and surname are joined with a space, so when both are empty the text is blank and
        ' the username is used, then the fixed letter.
        Dim initialsSource As String = FirstText(
            $"{Me.NameBox.Text} {Me.SurnameBox.Text}",
            Me.UsernameBox.Text,
            "К"
        )
        Me.ProfileInitialsText.Text = BuildInitials(initialsSource)

        Dim src As ImageSource = CreateImageSource(_imageData)
        Me.ProfileImage.Source = src
        ' The image and the initials are never shown together; a missing or undecodable image
        ' shows the initials.
        Me.ProfileImage.Visibility = If(src Is Nothing, Visibility.Collapsed, Visibility.Visible)
        Me.ProfileInitialsText.Visibility = If(src Is Nothing, Visibility.Visible, Visibility.Collapsed)
    End Sub

    ''' <summary>
    ''' Any readable image format is re-encoded as PNG at width 512 with its aspect ratio kept, so a
    ''' 2048×1536 JPEG becomes a 512×384 PNG. OnLoad reads the file fully so it is not kept open,
    ''' and Freeze makes the bitmap read-only.
    ''' </summary>
    Private Shared Function EncodeImageFileToBase64(filePath As String) As String
        Dim bitmap As New BitmapImage()
        bitmap.BeginInit()
        bitmap.CacheOption = BitmapCacheOption.OnLoad
        bitmap.DecodePixelWidth = 512
        bitmap.UriSource = New Uri(filePath, UriKind.Absolute)
        bitmap.EndInit()
        bitmap.Freeze()

        Dim encoder As New PngBitmapEncoder()
        encoder.Frames.Add(BitmapFrame.Create(bitmap))
        Using stream As New MemoryStream()
            encoder.Save(stream)
            Return Convert.ToBase64String(stream.ToArray())
        End Using
    End Function

    Private Shared Function CreateImageSource(rawImage As String) As ImageSource
        If String.IsNullOrWhiteSpace(rawImage) Then Return Nothing

        Try
            Dim base64 As String = rawImage.Trim()
            Dim commaIndex As Integer = base64.IndexOf(","c)
            ' Accepts both plain base64 and a data URI; for "data:image/png;base64,AAAA" only
            ' "AAAA" is decoded.
            If base64.StartsWith("data:", StringComparison.OrdinalIgnoreCase) AndAlso commaIndex >= 0 Then
                base64 = base64.Substring(commaIndex + 1)
            End If

            Dim bytes() As Byte = Convert.FromBase64String(base64)
            Using stream As New MemoryStream(bytes)
                Dim bitmap As New BitmapImage()
                bitmap.BeginInit()
                ' OnLoad is required because the stream is disposed at End Using; a lazily loading
                ' bitmap would lose its data.
                bitmap.CacheOption = BitmapCacheOption.OnLoad
                bitmap.StreamSource = stream
                bitmap.EndInit()
                bitmap.Freeze()
                Return bitmap
            End Using
        Catch
            ' Any bad base64 or image data gives Nothing, so the caller falls back to initials
            ' without an error.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the first argument that is not blank, trimmed, or an empty string if all are blank.
    ''' </summary>
    Private Shared Function FirstText(ParamArray values() As String) As String
        For Each value As String In values
            If Not String.IsNullOrWhiteSpace(value) Then Return value.Trim()
        Next

        Return ""
    End Function

    Private Shared Function BuildInitials(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then Return "--"

        ' Splits on spaces only, so "Ana Maria Petrova" gives "AM" and a tab does not separate
        ' words.
        Dim parts As String() = value.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        If parts.Length >= 2 Then
            Return (parts(0).Substring(0, 1) & parts(1).Substring(0, 1)).ToUpperInvariant()
        End If

        Dim firstPart As String = parts.FirstOrDefault()
        If String.IsNullOrWhiteSpace(firstPart) Then firstPart = value.Trim()
        If firstPart.Length = 1 Then Return firstPart.Substring(0, 1).ToUpperInvariant()
        ' A single word gives its first two letters: "marko" gives "MA", and "x" gives "X".
        Return firstPart.Substring(0, 2).ToUpperInvariant()
    End Function
End Class
