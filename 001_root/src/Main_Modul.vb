Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Windows

Public Module Main_Modul
    ''' <summary>
    ''' The character appended after the symbol is U+FE0E, the Unicode variation selector that asks
    ''' for the text (monochrome) form of the preceding symbol rather than its emoji form, so it
    ''' renders the same as the surrounding text.
    ''' </summary>
    Public ES = "⚡" & ChrW(&HFE0E)
    ''' <summary>
    ''' Cache for TodaysQuote. It is only ever assigned a response whose status was "success", so
    ''' once it is set no further request is sent for the life of the process; failed fetches leave
    ''' it Nothing and the next call tries the network again.
    ''' </summary>
    Dim LastQuote As QuoteResponse = Nothing
    ''' <summary>
    ''' Extra entropy passed to both ProtectedData.Protect and ProtectedData.Unprotect. Both sides
    ''' must use identical bytes, so changing this value makes every file written with the old value
    ''' fail to decrypt with a CryptographicException.
    ''' </summary>
    Private ReadOnly LoginCredentialsEntropy As Byte() = System.Text.Encoding.UTF8.GetBytes("root.saved-login.credentials.v1")
    ''' <summary>
    ''' Backing field for Active_Teacher; module-level, so every caller in the process sees and
    ''' replaces the same instance.
    ''' </summary>
    Private _Active_Teacher As Teacher
    Public Property Active_Teacher() As Teacher
        Get
            Return _Active_Teacher
        End Get
        Set(ByVal value As Teacher)
            _Active_Teacher = value
        End Set
    End Property

    ''' <summary>
    ''' Null username, password or language are stored as empty strings, so the JSON always carries
    ''' all three fields and a later decrypt never sees missing members. The JSON text is then
    ''' encrypted and written by EncryptStringToFile with the same scope.
    ''' </summary>
    Public Sub EncryptLoginCredentialsToFile(filePath As String, username As String, password As String, Optional language As String = Nothing, Optional scope As DataProtectionScope = DataProtectionScope.CurrentUser)
        Dim payload = Newtonsoft.Json.JsonConvert.SerializeObject(New SavedLoginCredentials With {
            .Username = If(username, String.Empty),
            .Password = If(password, String.Empty),
            .Language = If(language, String.Empty)
        })
        EncryptStringToFile(filePath, payload, scope)
    End Sub

    ''' <summary>
    ''' Returns Nothing when the file is absent or decrypts to blank text; otherwise deserialises
    ''' the JSON written by EncryptLoginCredentialsToFile. The scope must match the one used when
    ''' writing, and a file written by another Windows user under CurrentUser scope throws from
    ''' Unprotect rather than returning Nothing.
    ''' </summary>
    Public Function DecryptLoginCredentialsFromFile(filePath As String, Optional scope As DataProtectionScope = DataProtectionScope.CurrentUser) As SavedLoginCredentials
        ' File.Exists returns False for a null or empty path too, so this method returns Nothing
        ' there instead of the ArgumentException that DecryptStringFromFile would raise.
        If Not File.Exists(filePath) Then
            Return Nothing
        End If

        Dim payloadJson = DecryptStringFromFile(filePath, scope)
        If String.IsNullOrWhiteSpace(payloadJson) Then
            Return Nothing
        End If

        ' Deserialising a JSON object yields a SavedLoginCredentials whose empty fields were
        ' written as empty strings, not Nothing.
        Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of SavedLoginCredentials)(payloadJson)
    End Function

    ''' <summary>
    ''' Stores value as Base64 text of a DPAPI blob, replacing any existing file. With CurrentUser
    ''' scope only the same Windows account can decrypt it; LocalMachine lets any account on the
    ''' same machine decrypt it.
    ''' </summary>
    Public Sub EncryptStringToFile(filePath As String, value As String, Optional scope As DataProtectionScope = DataProtectionScope.CurrentUser)
        If String.IsNullOrWhiteSpace(filePath) Then
            Throw New ArgumentException("File path is required.", NameOf(filePath))
        End If

        ' GetDirectoryName returns an empty string for a bare file name such as "login.dat", in
        ' which case the file goes to the working directory and no folder is created.
        Dim directoryPath = Path.GetDirectoryName(filePath)
        If Not String.IsNullOrWhiteSpace(directoryPath) Then
            ' CreateDirectory does nothing when the folder already exists and creates any missing
            ' parents, so it is needed before WriteAllText, which fails on a missing folder.
            Directory.CreateDirectory(directoryPath)
        End If

        ' A Nothing value is stored as an empty string, so reading it back yields "" rather than
        ' Nothing.
        Dim plainBytes = System.Text.Encoding.UTF8.GetBytes(If(value, String.Empty))
        Dim protectedBytes = ProtectedData.Protect(plainBytes, LoginCredentialsEntropy, scope)
        ' Base64 keeps the binary blob as plain text. Reading must therefore go through
        ' DecryptStringFromFile, which reverses the Base64 step before unprotecting.
        File.WriteAllText(filePath, Convert.ToBase64String(protectedBytes), System.Text.Encoding.UTF8)
    End Sub

    ''' <summary>
    ''' Three outcomes: Nothing when the file does not exist, an empty string when the file holds
    ''' only whitespace, and the decrypted text otherwise. Callers can use that difference to tell a
    ''' missing file from an empty one.
    ''' </summary>
    Public Function DecryptStringFromFile(filePath As String, Optional scope As DataProtectionScope = DataProtectionScope.CurrentUser) As String
        If String.IsNullOrWhiteSpace(filePath) Then
            Throw New ArgumentException("File path is required.", NameOf(filePath))
        End If

        If Not File.Exists(filePath) Then
            Return Nothing
        End If

        Dim encodedData = File.ReadAllText(filePath, System.Text.Encoding.UTF8)
        If String.IsNullOrWhiteSpace(encodedData) Then
            Return String.Empty
        End If

        ' FromBase64String throws FormatException if the file text is not valid Base64, and
        ' Unprotect throws CryptographicException when the user, scope or entropy differ from
        ' those used to write it; neither is caught here.
        Dim protectedBytes = Convert.FromBase64String(encodedData)
        Dim unprotectedBytes = ProtectedData.Unprotect(protectedBytes, LoginCredentialsEntropy, scope)
        Return System.Text.Encoding.UTF8.GetString(unprotectedBytes)
    End Function

    ''' <summary>
    ''' Usable from any thread: with no running WPF application it answers Не without showing
    ''' anything, on the UI thread it shows the overlay directly, and from other threads it marshals
    ''' the call and blocks until the user answers.
    ''' </summary>
    Public Function AskYesNo(Optional message As String = "Дали сте сигурни?",
                             Optional title As String = "Потврда",
                             Optional yesText As String = "Да",
                             Optional noText As String = "Не") As AskResult
        If System.Windows.Application.Current Is Nothing Then
            Return AskResult.Не
        End If

        ' CheckAccess is True only on the dispatcher's own thread. Calling Invoke from that thread
        ' would also work, but the direct call avoids the extra dispatch.
        If System.Windows.Application.Current.Dispatcher.CheckAccess() Then
            Return ShowYesNoOverlayInternal(message, title, yesText, noText)
        End If

        ' Dispatcher.Invoke is synchronous, so the worker thread waits here and receives the
        ' AskResult returned on the UI thread.
        Return System.Windows.Application.Current.Dispatcher.Invoke(Function()
                                                                        Return ShowYesNoOverlayInternal(message, title, yesText, noText)
                                                                    End Function)
    End Function

    ''' <summary>
    ''' Returns Nothing both when no WPF application exists and when the user cancels the prompt, so
    ''' callers cannot tell those cases apart. Threading follows the same pattern as AskYesNo.
    ''' </summary>
    Public Function AskInteger(Optional message As String = "Enter an integer value.",
                               Optional title As String = "Enter number",
                               Optional okText As String = "OK",
                               Optional cancelText As String = "Cancel",
                               Optional defaultValue As Integer? = Nothing) As Integer?
        If System.Windows.Application.Current Is Nothing Then
            Return Nothing
        End If

        If System.Windows.Application.Current.Dispatcher.CheckAccess() Then
            Return ShowIntegerPromptInternal(message, title, okText, cancelText, defaultValue)
        End If

        Return System.Windows.Application.Current.Dispatcher.Invoke(Function()
                                                                        Return ShowIntegerPromptInternal(message, title, okText, cancelText, defaultValue)
                                                                    End Function)
    End Function

    ''' <summary>
    ''' Fire-and-wait message: does nothing without a WPF application, otherwise shows the overlay
    ''' on the UI thread and returns only after it is dismissed.
    ''' </summary>
    Public Sub ShowMessage(Optional message As String = "Порака",
                           Optional title As String = "Порака",
                           Optional okText As String = "OK")
        If System.Windows.Application.Current Is Nothing Then
            Exit Sub
        End If

        If System.Windows.Application.Current.Dispatcher.CheckAccess() Then
            ShowMessageOverlayInternal(message, title, okText)
        Else
            System.Windows.Application.Current.Dispatcher.Invoke(Sub()
                                                                     ShowMessageOverlayInternal(message, title, okText)
                                                                 End Sub)
        End If
    End Sub

    ''' <summary>
    ''' Shows the fiscal device panel modally on the UI thread; returns after the panel closes, or
    ''' at once when there is no application or window.
    ''' </summary>
    Public Sub Show_Fiscal_Device_Main()
        If System.Windows.Application.Current Is Nothing Then
            Exit Sub
        End If

        If System.Windows.Application.Current.Dispatcher.CheckAccess() Then
            ShowFiscalDeviceMainOverlayInternal()
        Else
            System.Windows.Application.Current.Dispatcher.Invoke(Sub()
                                                                     ShowFiscalDeviceMainOverlayInternal()
                                                                 End Sub)
        End If
    End Sub

    ''' <summary>
    ''' Draws the prompt inside the active window instead of a new window. It blurs the window's
    ''' existing content, lays a transparent grid over the whole layout and runs a nested dispatcher
    ''' loop until an answer arrives. It answers Не when no window or host grid can be found.
    ''' </summary>
    Private Function ShowYesNoOverlayInternal(message As String,
                                             title As String,
                                             yesText As String,
                                             noText As String) As AskResult
        ' ResolveActiveWindow prefers the active window, then the main window, then any window.
        Dim targetWindow = ResolveActiveWindow()
        If targetWindow Is Nothing Then
            Return AskResult.Не
        End If

        ' EnsureOverlayHostGrid may wrap the window's content in a new Grid, and that wrapper
        ' stays in place after the prompt closes.
        Dim hostGrid = EnsureOverlayHostGrid(targetWindow)
        If hostGrid Is Nothing Then
            Return AskResult.Не
        End If

        ' The children are snapshotted before the overlay is added, so the overlay itself is not
        ' blurred and the restore loop only touches elements that were there before.
        Dim children = hostGrid.Children.OfType(Of UIElement)().ToList()
        ' Each element's current Effect is remembered, including Nothing, so an element that
        ' already had its own effect gets it back afterwards. An element can appear only once in
        ' Children, so the dictionary keys never collide.
        Dim originalEffects = children.ToDictionary(Function(element) element, Function(element) element.Effect)
        For Each child In children
            child.Effect = New System.Windows.Media.Effects.BlurEffect() With {
                .Radius = 10
            }
        Next

        ' Transparent, unlike a Nothing background, is hit-testable in WPF, so clicks on empty
        ' overlay space reach the overlay and can be treated as a dismissal.
        Dim overlay = New System.Windows.Controls.Grid() With {
            .Background = System.Windows.Media.Brushes.Transparent,
            .Focusable = True
        }
        ' Integer.MaxValue puts the overlay above every sibling in the host grid, whatever ZIndex
        ' they use.
        System.Windows.Controls.Panel.SetZIndex(overlay, Integer.MaxValue)
        System.Windows.Controls.Grid.SetRow(overlay, 0)
        System.Windows.Controls.Grid.SetColumn(overlay, 0)
        ' A Grid with no RowDefinitions still has one implicit row, hence the minimum of 1. With
        ' three defined rows the span is 3, covering the whole window.
        System.Windows.Controls.Grid.SetRowSpan(overlay, Math.Max(1, hostGrid.RowDefinitions.Count))
        System.Windows.Controls.Grid.SetColumnSpan(overlay, Math.Max(1, hostGrid.ColumnDefinitions.Count))

        Dim promptControl = New YesNoPromptControl() With {
            .HorizontalAlignment = HorizontalAlignment.Center,
            .VerticalAlignment = VerticalAlignment.Center,
            .PromptTitle = title,
            .PromptMessage = message,
            .YesText = yesText,
            .NoText = noText
        }

        overlay.Children.Add(promptControl)
        hostGrid.Children.Add(overlay)

        ' Stays Не unless an answer arrives, so a nested loop that ends any other way still yields
        ' a defined result.
        Dim result As AskResult = AskResult.Не
        Dim isCompleted As Boolean = False
        Dim frame = New System.Windows.Threading.DispatcherFrame()

        ' Both the prompt's Answered event and a click outside can end the dialog. The isCompleted
        ' flag makes the first one win and ignores any later call.
        Dim completeDialog As Action(Of AskResult) =
            Sub(answer As AskResult)
                If isCompleted Then
                    Exit Sub
                End If

                isCompleted = True
                result = answer
                ' Setting Continue to False makes PushFrame return once the current event handler
                ' finishes.
                frame.Continue = False
            End Sub

        AddHandler promptControl.Answered, Sub(answer As AskResult)
                                                completeDialog(answer)
                                            End Sub
        ' PreviewMouseDown tunnels from the overlay down to the prompt. OriginalSource equals the
        ' overlay only when the press hit empty overlay space, not the prompt control, so only
        ' outside clicks count as Не.
        AddHandler overlay.PreviewMouseDown, Sub(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
                                                 If e.OriginalSource Is overlay Then
                                                     completeDialog(AskResult.Не)
                                                 End If
                                             End Sub

        ' Focus is given to the prompt so keyboard input reaches it rather than the blurred
        ' content behind.
        overlay.Focus()
        promptControl.Focus()
        System.Windows.Input.Keyboard.Focus(promptControl)

        Try
            ' PushFrame runs a nested message loop. The UI stays responsive and the prompt can be
            ' clicked, yet this method does not return until completeDialog stops the frame.
            System.Windows.Threading.Dispatcher.PushFrame(frame)
        Finally
            ' The Finally block removes the overlay and restores the saved effects even if the
            ' nested loop ends with an exception, so the window is never left blurred.
            hostGrid.Children.Remove(overlay)
            For Each kvp In originalEffects
                kvp.Key.Effect = kvp.Value
            Next
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Same overlay approach as the yes/no prompt, but it dims instead of blurring and returns no
    ''' value. When no window or host grid is available it falls back to a standard warning
    ''' MessageBox, so the message is still shown.
    ''' </summary>
    Private Sub ShowMessageOverlayInternal(message As String,
                                          title As String,
                                          okText As String)
        Dim targetWindow = ResolveActiveWindow()
        If targetWindow Is Nothing Then
            System.Windows.MessageBox.Show(message, title, System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Warning)
            Exit Sub
        End If

        Dim hostGrid = EnsureOverlayHostGrid(targetWindow)
        If hostGrid Is Nothing Then
            System.Windows.MessageBox.Show(message, title, System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Warning)
            Exit Sub
        End If

        ' Alpha 160 of 255 gives black at about 63% opacity over the content. Because the brush is
        ' non-null, the overlay also receives outside clicks.
        Dim overlay = New System.Windows.Controls.Grid() With {
            .Background = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromArgb(160, 0, 0, 0)),
            .Focusable = True
        }
        System.Windows.Controls.Panel.SetZIndex(overlay, Integer.MaxValue)
        System.Windows.Controls.Grid.SetRow(overlay, 0)
        System.Windows.Controls.Grid.SetColumn(overlay, 0)
        System.Windows.Controls.Grid.SetRowSpan(overlay, Math.Max(1, hostGrid.RowDefinitions.Count))
        System.Windows.Controls.Grid.SetColumnSpan(overlay, Math.Max(1, hostGrid.ColumnDefinitions.Count))

        Dim promptControl = New MessagePromptControl() With {
            .HorizontalAlignment = HorizontalAlignment.Center,
            .VerticalAlignment = VerticalAlignment.Center,
            .PromptTitle = title,
            .PromptMessage = message,
            .OkText = okText
        }

        overlay.Children.Add(promptControl)
        hostGrid.Children.Add(overlay)

        ' Guards against double completion, since the Closed event and an outside click can both
        ' fire.
        Dim isCompleted As Boolean = False
        Dim frame = New System.Windows.Threading.DispatcherFrame()

        Dim completeDialog As Action =
            Sub()
                If isCompleted Then
                    Exit Sub
                End If

                isCompleted = True
                frame.Continue = False
            End Sub

        ' Both the control's Closed event and a click on the dimmed area dismiss the message.
        AddHandler promptControl.Closed, Sub()
                                              completeDialog()
                                          End Sub
        AddHandler overlay.PreviewMouseDown, Sub(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
                                                 If e.OriginalSource Is overlay Then
                                                     completeDialog()
                                                 End If
                                             End Sub

        overlay.Focus()
        promptControl.Focus()
        System.Windows.Input.Keyboard.Focus(promptControl)

        Try
            System.Windows.Threading.Dispatcher.PushFrame(frame)
        Finally
            ' Only the overlay has to be removed here, because this path changes no child effects.
            hostGrid.Children.Remove(overlay)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the other prompts this uses a separate modal window. When a window is found it
    ''' becomes the owner, so the dialog stays above it; otherwise the dialog is shown unowned.
    ''' </summary>
    Private Function ShowIntegerPromptInternal(message As String,
                                              title As String,
                                              okText As String,
                                              cancelText As String,
                                              defaultValue As Integer?) As Integer?
        Dim targetWindow = ResolveActiveWindow()
        Dim dialog = New IntegerPromt() With {
            .PromptTitle = title,
            .PromptMessage = message,
            .OkText = okText,
            .CancelText = cancelText,
            .DefaultValue = defaultValue
        }

        If targetWindow IsNot Nothing Then
            dialog.Owner = targetWindow
        End If

        ' ShowDialog returns a nullable Boolean, and the comparison is True only when the dialog
        ' set DialogResult to True. Cancel or closing the window yields Nothing.
        If dialog.ShowDialog() = True Then
            Return dialog.ResultValue
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Shows the fiscal device control in a borderless, transparent, content-sized window centred
    ''' on the active window. The owner is blurred while the dialog is open, and nothing is shown
    ''' when no window exists.
    ''' </summary>
    Private Sub ShowFiscalDeviceMainOverlayInternal()
        Dim targetWindow = ResolveActiveWindow()
        If targetWindow Is Nothing Then
            Exit Sub
        End If

        Dim content = New Controls.Financial.FiscalDeviceMain() With {
            .HorizontalAlignment = HorizontalAlignment.Center,
            .VerticalAlignment = VerticalAlignment.Center
        }

        ' AllowsTransparency requires WindowStyle None, and the pair lets the control's own shape
        ' show without window chrome; SizeToContent makes the window as large as the control.
        Dim dialog = New System.Windows.Window() With {
            .Owner = targetWindow,
            .WindowStyle = System.Windows.WindowStyle.None,
            .ResizeMode = System.Windows.ResizeMode.NoResize,
            .AllowsTransparency = True,
            .Background = System.Windows.Media.Brushes.Transparent,
            .ShowInTaskbar = False,
            .ShowActivated = True,
            .WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner,
            .SizeToContent = System.Windows.SizeToContent.WidthAndHeight,
            .Content = content
        }

        ' The control signals closing through CloseRequested. Setting DialogResult on a window
        ' opened with ShowDialog ends the modal call.
        AddHandler content.CloseRequested, Sub()
                                                dialog.DialogResult = True
                                                dialog.Close()
                                            End Sub

        ' The owner's existing effect is saved so the Finally block can put it back exactly,
        ' including Nothing.
        Dim originalEffect = targetWindow.Effect
        targetWindow.Effect = New System.Windows.Media.Effects.BlurEffect() With {
            .Radius = 10
        }

        Try
            ' ShowDialog blocks until the dialog closes, and the owner keeps the blur for that
            ' whole time.
            dialog.ShowDialog()
        Finally
            targetWindow.Effect = originalEffect
        End Try
    End Sub

    ''' <summary>
    ''' Fallback order: the first window reporting IsActive, then Application.MainWindow, then the
    ''' first window in the collection, and finally Nothing when the application has no windows.
    ''' </summary>
    Private Function ResolveActiveWindow() As System.Windows.Window
        If System.Windows.Application.Current Is Nothing Then
            Return Nothing
        End If

        ' Application.Windows is a non-generic collection, hence the TryCast on each entry.
        For Each w In System.Windows.Application.Current.Windows
            Dim window = TryCast(w, System.Windows.Window)
            If window IsNot Nothing AndAlso window.IsActive Then
                Return window
            End If
        Next

        If System.Windows.Application.Current.MainWindow IsNot Nothing Then
            Return System.Windows.Application.Current.MainWindow
        End If

        Return System.Windows.Application.Current.Windows.OfType(Of System.Windows.Window)().FirstOrDefault()
    End Function

    ''' <summary>
    ''' Returns a Grid that overlays can be added to. A window whose Content is already a Grid is
    ''' used as is; any other content is moved into a new Grid, which becomes the window's permanent
    ''' Content.
    ''' </summary>
    Private Function EnsureOverlayHostGrid(targetWindow As System.Windows.Window) As System.Windows.Controls.Grid
        If targetWindow Is Nothing Then
            Return Nothing
        End If

        Dim existingGrid = TryCast(targetWindow.Content, System.Windows.Controls.Grid)
        If existingGrid IsNot Nothing Then
            Return existingGrid
        End If

        ' Content that is not a UIElement, such as a plain string, fails this cast and is not
        ' carried into the new grid.
        Dim existingContent = TryCast(targetWindow.Content, System.Windows.UIElement)
        Dim hostGrid = New System.Windows.Controls.Grid()
        ' WPF lets an element have only one logical parent, so the content has to be detached from
        ' the window before it can be added to the grid; adding it first throws
        ' InvalidOperationException.
        targetWindow.Content = Nothing

        If existingContent IsNot Nothing Then
            hostGrid.Children.Add(existingContent)
        End If

        targetWindow.Content = hostGrid
        Return hostGrid
    End Function

    ''' <summary>
    ''' Uses NumberStyles.Any with the invariant culture, so "1,234.5", "1e3", "(12)" and values
    ''' padded with spaces all count as numeric. Nothing and "" return False.
    ''' </summary>
    Public Function IsNumeric(value As String) As Boolean
        Dim d As Double
        Return Double.TryParse(value, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, d)
    End Function

    ''' <summary>
    ''' Fetches a quote with a 10-second timeout and caches only a successful one. Every failure is
    ''' returned as a new QuoteResponse that carries just a message, so callers must check the
    ''' status or message rather than catch exceptions.
    ''' </summary>
    Public Function TodaysQuote() As QuoteResponse
        ' Check if TodaysQuote has already been set
        If Not LastQuote Is Nothing Then
            Return LastQuote  ' Return cached quote
        End If

        ' Initialize a variable to store the response
        Dim response As WebResponse = Nothing
        ' Remains empty if the request fails before the body is read.
        Dim json As String = ""

        ' Declared outside the Try so the Finally block can close it on every path.
        Dim reader As StreamReader = Nothing

        Try
            ' Create and send the HTTP GET request
            Dim request As WebRequest = WebRequest.Create("https://server.example/quotes/get_random_english.php")
            request.Method = "GET"
            ' Timeout is in milliseconds; 10000 means GetResponse throws a WebException after 10
            ' seconds without a response, and that is reported through the web-error branch.
            request.Timeout = 10000  ' Timeout after 10 seconds of no response

            ' Get the response
            response = request.GetResponse()

            ' Read the JSON response
            Using dataStream As Stream = response.GetResponseStream()
                ' The stream is read as UTF-8 whatever charset the server declares.
                reader = New StreamReader(dataStream, System.Text.Encoding.UTF8)
                json = reader.ReadToEnd()
            End Using

            ' Deserialize the JSON response into a QuoteResponse object
            Dim quoteResponse As QuoteResponse = Newtonsoft.Json.JsonConvert.DeserializeObject(Of QuoteResponse)(json)

            ' Check if the quote was successfully retrieved
            If quoteResponse.status = "success" Then
                ' Only this branch fills the cache, so a response with any other status is never
                ' reused.
                LastQuote = quoteResponse
                Return LastQuote
            Else
                ' Handle errors or messages returned from the server
                Return New QuoteResponse With {.message = "No quote available: " & If(quoteResponse.message, "Unknown error")}
            End If

        Catch webEx As WebException
            ' Handle specific web errors (network, timeouts, etc.)
            If TypeOf webEx.Response Is HttpWebResponse Then
                ' A WebException carries an HttpWebResponse when the server answered with an error
                ' status. Timeouts and DNS or connection failures have no response and fall
                ' through to the generic network message.
                Dim httpResponse = DirectCast(webEx.Response, HttpWebResponse)
                ' Each of 404, 503 and 500 gets a fixed message; any other HTTP status includes
                ' the exception text.
                Select Case httpResponse.StatusCode
                    Case HttpStatusCode.NotFound
                        Return New QuoteResponse With {.message = "Quote service not found"}
                    Case HttpStatusCode.ServiceUnavailable
                        Return New QuoteResponse With {.message = "Quote service unavailable"}
                    Case HttpStatusCode.InternalServerError
                        Return New QuoteResponse With {.message = "Server error in quote service"}
                    Case Else
                        Return New QuoteResponse With {.message = "Web error: " & webEx.Message}
                End Select
            End If

            ' General web exceptions (network issues, timeouts, etc.)
            Return New QuoteResponse With {.message = "Network error: " & webEx.Message}

        Catch jsonEx As Newtonsoft.Json.JsonException
            ' Handle JSON parsing errors
            Return New QuoteResponse With {.message = "Error parsing quote data: " & jsonEx.Message}

        Catch ex As Exception
            ' Handle any other unexpected errors
            Return New QuoteResponse With {.message = "Error fetching quote: " & ex.Message}

        Finally
            ' Close resources
            If reader IsNot Nothing Then reader.Close()
            ' Response and reader are closed in Finally because they were not opened in Using
            ' blocks, so sockets are released on success and on every error path.
            If response IsNot Nothing Then response.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the first IPv4 address the local host name resolves to, in the order DNS returns
    ''' them, skipping IPv6 entries. It returns "" when no IPv4 address exists; resolution failures
    ''' are not caught.
    ''' </summary>
    Public Function ThisIP() As String
        Dim host_name = System.Net.Dns.GetHostName()
        Dim ip_addresses = System.Net.Dns.GetHostEntry(host_name).AddressList

        For Each ip In ip_addresses
            If (ip.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork) Then
                Return ip.ToString()
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Twenty-four-hour date and time. In .NET custom formats ':' is the culture's time separator
    ''' while '-' is literal, so the output follows the current culture's time separator.
    ''' </summary>
    Function TimeToSql(ByVal dt As DateTime) As String
        Return dt.ToString("yyyy-MM-dd HH:mm:ss")
    End Function

    ''' <summary>
    ''' Date only, year first with literal dashes.
    ''' </summary>
    Function DateToSql(ByVal dt As DateTime) As String
        Return dt.ToString("yyyy-MM-dd")
    End Function

    ''' <summary>
    ''' Day-first date with literal dots, for display.
    ''' </summary>
    Function xDatum(ByVal dt As DateTime) As String
        Return dt.ToString("dd.MM.yyyy")
    End Function

    ''' <summary>
    ''' Overload of TimeToSql. A call with only the date argument binds to the one-parameter version
    ''' above, which produces the same text as this one with IncludeDate True. Passing False gives
    ''' only the time, for example "14:05:09".
    ''' </summary>
    Function TimeToSql(ByVal dt As DateTime, Optional ByVal IncludeDate As Boolean = True) As String
        Dim full = "HH:mm:ss"
        If IncludeDate Then
            full = "yyyy-MM-dd " & full
        End If

        Return dt.ToString(full)
    End Function


    ''' <summary>
    ''' Day-first date followed by the 24-hour time.
    ''' </summary>
    Function xTime(ByVal dt As DateTime) As String
        Return dt.ToString("dd.MM.yyyy HH:mm:ss")
    End Function

    ''' <summary>
    ''' Removes tax that is included in a total: Total / (1 + TaxPercent/100). For example Total 118
    ''' with TaxPercent 18 gives 118 / 1.18 = 100. Decimals -1 (the default) skips rounding, and
    ''' zero tax returns Total unchanged.
    ''' </summary>
    Function BaseFromTotal(Total As Decimal, TaxPercent As Decimal, Optional Decimals As Integer = -1) As Decimal
        If TaxPercent = 0D Then Return Total
        If Decimals > -1 Then
            ' Math.Round on Decimal uses banker's rounding, so midpoints go to the even digit.
            ' Example: Total 10, tax 18, Decimals 2 gives 8.4745... which rounds to 8.47. A
            ' TaxPercent of -100 makes the divisor zero and throws DivideByZeroException.
            Return Math.Round(Total / (1 + (TaxPercent / 100)), Decimals)
        End If

        Return Total / (1 + (TaxPercent / 100))
    End Function

    ''' <summary>
    ''' Posts the query fields as a form and returns the raw response body. When the body contains
    ''' the exact text status":"error" it returns the server's Message instead, and any exception
    ''' becomes "Error: " plus its message. Callers therefore get data, a server message or an error
    ''' string all as one String.
    ''' </summary>
    Function Get_Data_From_Server(Username As String, Password As String, From_Database As String, Table_Name As String, Optional Filter As String = "", Optional Order_By As String = "", Optional ByVal Limit As String = "") As String
        Dim Result As WebResponseMessage = Nothing
        Dim Response_str = ""

        Try
            Dim URL As String = "https://server.example/get_data_in_json.php"

            ' Each value is percent-encoded so '&', '=' or spaces inside a filter cannot split or
            ' corrupt the form fields. A Nothing argument makes EscapeDataString throw, which ends
            ' in the "Error: " return.
            Dim data As String = $"user={Uri.EscapeDataString(Username)}&passw={Uri.EscapeDataString(Password)}&from_database={Uri.EscapeDataString(From_Database)}&table_name={Uri.EscapeDataString(Table_Name)}&filter={Uri.EscapeDataString(Filter)}&order_by={Uri.EscapeDataString(Order_By)}&limit={Uri.EscapeDataString(Limit)}"

            Dim request As HttpWebRequest = CType(WebRequest.Create(URL), HttpWebRequest)
            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"

            Dim byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(data)
            ' ContentLength must equal the UTF-8 byte count and be set before GetRequestStream.
            ' After escaping the text is ASCII, so bytes and characters match.
            request.ContentLength = byteArray.Length

            Using dataStream As Stream = request.GetRequestStream()
                dataStream.Write(byteArray, 0, byteArray.Length)
            End Using

            ' GetResponse throws a WebException for non-success HTTP statuses, so those also come
            ' back as "Error: " strings.
            Dim response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)

            Using reader As New StreamReader(response.GetResponseStream())
                Response_str = reader.ReadToEnd()
                ' The substring test is exact, with no spaces: a body formatted as "status":
                ' "error" is returned raw. A Status of Nothing after deserialising throws and is
                ' reported through the Catch.
                If Response_str.Contains("status"":""error") Then
                    Result = Newtonsoft.Json.JsonConvert.DeserializeObject(Of WebResponseMessage)(Response_str)
                    Select Case Result.Status.ToLower()
                        Case "error"
                            Return Result.Message
                    End Select
                End If
            End Using
        Catch ex As Exception
            Return "Error: " & ex.Message
        End Try
        Return Response_str
    End Function

    ''' <summary>
    ''' Same request, parameters and error handling as Get_Data_From_Server, posting to the same
    ''' script; the only difference is that Limit is passed ByVal by default rather than declared
    ''' explicitly.
    ''' </summary>
    Function Get_Data_From_Zallavex(Username As String, Password As String, From_Database As String, Table_Name As String, Optional Filter As String = "", Optional Order_By As String = "", Optional Limit As String = "") As String
        Dim Result As WebResponseMessage = Nothing
        Dim Response_str = ""

        Try
            Dim URL As String = "https://server.example/get_data_in_json.php"

            Dim data As String = $"user={Uri.EscapeDataString(Username)}&passw={Uri.EscapeDataString(Password)}&from_database={Uri.EscapeDataString(From_Database)}&table_name={Uri.EscapeDataString(Table_Name)}&filter={Uri.EscapeDataString(Filter)}&order_by={Uri.EscapeDataString(Order_By)}&limit={Uri.EscapeDataString(Limit)}"

            Dim request As HttpWebRequest = CType(WebRequest.Create(URL), HttpWebRequest)
            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"

            Dim byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(data)
            request.ContentLength = byteArray.Length

            Using dataStream As Stream = request.GetRequestStream()
                dataStream.Write(byteArray, 0, byteArray.Length)
            End Using

            Dim response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)

            Using reader As New StreamReader(response.GetResponseStream())
                Response_str = reader.ReadToEnd()
                If Response_str.Contains("status"":""error") Then
                    Result = Newtonsoft.Json.JsonConvert.DeserializeObject(Of WebResponseMessage)(Response_str)
                    Select Case Result.Status.ToLower()
                        Case "error"
                            Return Result.Message
                    End Select
                End If
            End Using
        Catch ex As Exception
            Return "Error: " & ex.Message
        End Try
        Return Response_str
    End Function


    ''' <summary>
    ''' Asks the server for the table names matching the prefix. The JSON tables array is copied
    ''' into List_Strings and its length into Affected_Rows. Every failure, including bad JSON or a
    ''' missing status field, comes back as a WebResponseMessage with Status "error".
    ''' </summary>
    Function Get_Tables_Like(Username As String, Password As String, Database As String, From_Database As String, Table_Prefix As String) As WebResponseMessage
        Try
            ' Define the URL for the new PHP script
            Dim URL As String = "https://server.example/get_tables_like.php"

            ' Encode the parameters
            Dim data As String = $"user={Uri.EscapeDataString(Username)}&passw={Uri.EscapeDataString(Password)}&database_name={Uri.EscapeDataString(Database)}&from_database={Uri.EscapeDataString(From_Database)}&table_prefix={Uri.EscapeDataString(Table_Prefix)}"

            ' Create the HTTP request
            Dim request As HttpWebRequest = CType(WebRequest.Create(URL), HttpWebRequest)
            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"

            ' Write data to the request stream
            Dim byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(data)
            request.ContentLength = byteArray.Length

            Using dataStream As Stream = request.GetRequestStream()
                dataStream.Write(byteArray, 0, byteArray.Length)
            End Using

            ' Get the response from the server
            Dim response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)

            ' Read and process the response
            Using reader As New StreamReader(response.GetResponseStream())
                ' JObject.Parse throws on an empty body or a non-object JSON value. The Catch
                ' turns that into an error result.
                Dim jsonResponse = Newtonsoft.Json.Linq.JObject.Parse(reader.ReadToEnd())

                ' The status comparison ignores case, so "Success" is accepted. A response without
                ' a "status" key makes the indexer return Nothing, and the ToString call then
                ' throws into the Catch.
                If jsonResponse("status").ToString().ToLower() = "success" Then
                    ' Extract the tables list
                    Dim tables As New List(Of String)

                    ' Each array entry is converted with ToString, so a non-string entry becomes
                    ' its JSON text.
                    For Each table As Newtonsoft.Json.Linq.JToken In jsonResponse("tables")
                        tables.Add(table.ToString())
                    Next

                    ' Create a WebResponseMessage object with the list of tables
                    Return New WebResponseMessage() With {
                    .Status = "success",
                    .Message = "Tables retrieved successfully. Count: " & jsonResponse("count").ToString(),
                    .List_Strings = tables,
                    .Affected_Rows = tables.Count
                }
                Else
                    ' Handle error response
                    Return New WebResponseMessage() With {
                    .Status = "error",
                    .Message = jsonResponse("message").ToString()
                }
                End If
            End Using
        Catch ex As Exception
            ' Handle any exceptions during the process
            Return New WebResponseMessage() With {
            .Status = "error",
            .Message = "Error: " & ex.Message
        }
        End Try
    End Function

    ''' <summary>
    ''' Same request as Get_Tables_Like against the same script. The differences are the success
    ''' message, which counts the names locally instead of reading the server's "count", and the
    ''' prefix on exception messages.
    ''' </summary>
    Function Get_Tables_Starting_With(Username As String, Password As String, Database As String, From_Database As String, Table_Prefix As String) As WebResponseMessage
        Try
            ' Define the URL for the new PHP script
            Dim URL As String = "https://server.example/get_tables_like.php"

            ' Encode the parameters
            Dim data As String = $"user={Uri.EscapeDataString(Username)}&passw={Uri.EscapeDataString(Password)}&database_name={Uri.EscapeDataString(Database)}&from_database={Uri.EscapeDataString(From_Database)}&table_prefix={Uri.EscapeDataString(Table_Prefix)}"

            ' Create the HTTP request
            Dim request As HttpWebRequest = CType(WebRequest.Create(URL), HttpWebRequest)
            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"

            ' Write data to the request stream
            Dim byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(data)
            request.ContentLength = byteArray.Length

            Using dataStream As Stream = request.GetRequestStream()
                dataStream.Write(byteArray, 0, byteArray.Length)
            End Using

            ' Get the response from the server
            Dim response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)

            ' Read and process the response
            Using reader As New StreamReader(response.GetResponseStream())
                ' Parse failures and missing keys behave as in Get_Tables_Like and end in the
                ' Catch.
                Dim jsonResponse = Newtonsoft.Json.Linq.JObject.Parse(reader.ReadToEnd())

                If jsonResponse("status").ToString().ToLower() = "success" Then
                    ' Extract the tables list
                    Dim tables As New List(Of String)

                    For Each table As Newtonsoft.Json.Linq.JToken In jsonResponse("tables")
                        tables.Add(table.ToString())
                    Next

                    ' Return the result
                    Return New WebResponseMessage() With {
                    .Status = "success",
                    .Message = "Found " & tables.Count.ToString() & " tables",
                    .List_Strings = tables,
                    .Affected_Rows = tables.Count
                }
                Else
                    ' Handle error response
                    Return New WebResponseMessage() With {
                    .Status = "error",
                    .Message = jsonResponse("message").ToString()
                }
                End If
            End Using
        Catch ex As Exception
            ' Handle any exceptions during the process
            Return New WebResponseMessage() With {
            .Status = "error",
            .Message = "Error getting tables: " & ex.Message
        }
        End Try
    End Function


    ''' <summary>
    ''' Returns the server's JSON text unchanged on success. An error response is reduced to the
    ''' bare text "Error: " without the server's message, so callers should test for that prefix
    ''' rather than try to parse it.
    ''' </summary>
    Function Get_Users_By_Company(Username As String, Password As String, CompanyId As String) As String
        Try
            Dim URL As String = "https://server.example/users_in_companies.php"

            ' Create the HTTP request data
            Dim data As String = $"user={Uri.EscapeDataString(Username)}&passw={Uri.EscapeDataString(Password)}&company_id={Uri.EscapeDataString(CompanyId)}"

            Dim request As HttpWebRequest = CType(WebRequest.Create(URL), HttpWebRequest)
            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"

            Dim byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(data)
            request.ContentLength = byteArray.Length

            ' Write the request data to the server
            Using dataStream As Stream = request.GetRequestStream()
                dataStream.Write(byteArray, 0, byteArray.Length)
            End Using

            ' Get the response from the server
            Dim response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)

            ' Read the response
            Using reader As New StreamReader(response.GetResponseStream())
                Dim result As String = reader.ReadToEnd()

                ' Check if the response contains an error message
                If result.StartsWith("{""status"":""error""") Then
                    Return "Error: "
                Else
                    ' Return the successful response (JSON string of the users)
                    Return result
                End If
            End Using

        Catch ex As WebException
            ' Handle HTTP request errors
            Return "Error: " & ex.Message

        Catch ex As Exception
            ' Handle other errors
            Return "Error: " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Sends an update request and returns the server's deserialised reply. The password field is
    ''' named "pass" here, while the read functions send "passw". Null_For_Empty is sent as 1 or 0.
    ''' </summary>
    Function Update_Table_On_Server(Username As String, Password As String, CompanyID As String, Table_Name As String, Update_Data As String, Where_Condition As String, Null_For_Empty As Boolean) As WebResponseMessage
        Dim Result As WebResponseMessage = Nothing

        Try
            Dim URL As String = "https://server.example/update_row.php"
            ' The If expression yields an Integer, which is converted to a String before escaping,
            ' so the field carries "1" or "0".
            Dim data As String = $"user={Uri.EscapeDataString(Username)}&pass={Uri.EscapeDataString(Password)}&company_id={Uri.EscapeDataString(CompanyID)}&table_name={Uri.EscapeDataString(Table_Name)}&update_data={Uri.EscapeDataString(Update_Data)}&where_condition={Uri.EscapeDataString(Where_Condition)}&null_for_empty={Uri.EscapeDataString(If(Null_For_Empty, 1, 0))}"

            Dim request As HttpWebRequest = CType(WebRequest.Create(URL), HttpWebRequest)
            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"

            Dim byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(data)
            request.ContentLength = byteArray.Length

            Using dataStream As Stream = request.GetRequestStream()
                dataStream.Write(byteArray, 0, byteArray.Length)
            End Using

            Dim response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)

            Using reader As New StreamReader(response.GetResponseStream())
                Dim response_str = reader.ReadToEnd()
                ' An empty body deserialises to Nothing, so callers can receive Nothing as well as
                ' an error result.
                Result = Newtonsoft.Json.JsonConvert.DeserializeObject(Of WebResponseMessage)(response_str)
            End Using
        Catch ex As Exception
            ' Network, HTTP-status and JSON errors all become an error result carrying only the
            ' exception text.
            Return New WebResponseMessage With {
                .Status = "error",
                .Message = ex.Message
            }
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Asks the server to create Target_Table from Source_Table and returns its deserialised reply;
    ''' failures come back as Status "error" with the exception message.
    ''' </summary>
    Function Create_Table_On_Server(Username As String, Password As String, Database As String, Source_Table As String, Target_Table As String) As WebResponseMessage
        Dim Result As WebResponseMessage = Nothing

        Try
            Dim URL As String = "https://server.example/create_table.php"
            Dim data As String = $"user={Uri.EscapeDataString(Username)}&pass={Uri.EscapeDataString(Password)}&database_name={Uri.EscapeDataString(Database)}&source_table={Uri.EscapeDataString(Source_Table)}&target_table={Uri.EscapeDataString(Target_Table)}"

            Dim request As HttpWebRequest = CType(WebRequest.Create(URL), HttpWebRequest)
            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"

            Dim byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(data)
            request.ContentLength = byteArray.Length

            Using dataStream As Stream = request.GetRequestStream()
                dataStream.Write(byteArray, 0, byteArray.Length)
            End Using

            Dim response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)

            Using reader As New StreamReader(response.GetResponseStream())
                Dim response_str = reader.ReadToEnd()
                ' As in the update call, an empty body leaves the result as Nothing.
                Result = Newtonsoft.Json.JsonConvert.DeserializeObject(Of WebResponseMessage)(response_str)
            End Using
        Catch ex As Exception
            Return New WebResponseMessage With {
                .Status = "error",
                .Message = ex.Message
            }
        End Try

        Return Result
    End Function


    ''' <summary>
    ''' Unlike its neighbours this has no Try block, so network failures, HTTP error statuses and
    ''' JSON errors reach the caller as exceptions. In_Datatable is sent in the from_database field.
    ''' </summary>
    Function Insert_Into_Table_On_Server(Username As String, Password As String, Database As String, In_Datatable As String, Table_Name As String, Insert_Data As String) As WebResponseMessage
        Dim Result As WebResponseMessage = Nothing

        Dim url As String = "https://server.example/insert_rows.php"
        Dim data As String = $"user={Uri.EscapeDataString(Username)}&pass={Uri.EscapeDataString(Password)}&database_name={Uri.EscapeDataString(Database)}&from_database={Uri.EscapeDataString(In_Datatable)}&table_name={Uri.EscapeDataString(Table_Name)}&insert_data={Uri.EscapeDataString(Insert_Data)}"

        Dim request As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
        request.Method = "POST"
        request.ContentType = "application/x-www-form-urlencoded"

        Dim byteArray = System.Text.Encoding.UTF8.GetBytes(data)
        request.ContentLength = byteArray.Length

        Using dataStream As Stream = request.GetRequestStream()
            dataStream.Write(byteArray, 0, byteArray.Length)
        End Using

        ' Non-success HTTP statuses throw WebException here.
        Dim response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
        Using reader As New StreamReader(response.GetResponseStream())
            Dim responseStr As String = reader.ReadToEnd()
            Result = Newtonsoft.Json.JsonConvert.DeserializeObject(Of WebResponseMessage)(responseStr)
        End Using

        Return Result
    End Function

    ''' <summary>
    ''' Deletes one row identified by Id, UID and the company. The integers are converted to text
    ''' before escaping, and any failure becomes an error result.
    ''' </summary>
    Function Delete_Row_From_Server(Username As String, Password As String, From_Database As String, TableName As String, Id As Integer, UID As Integer, CompanyID As String) As WebResponseMessage
        Dim Result As WebResponseMessage = Nothing

        Try
            ' Construct the URL and parameters for the POST request
            Dim URL As String = "https://server.example/delete_row.php"
            ' Id and UID are Integers, so they are turned into their decimal strings before
            ' EscapeDataString is applied.
            Dim postData As String = $"user={Uri.EscapeDataString(Username)}&pass={Uri.EscapeDataString(Password)}&from_database={Uri.EscapeDataString(From_Database)}&table_name={Uri.EscapeDataString(TableName)}&id={Uri.EscapeDataString(Id)}&uid={Uri.EscapeDataString(UID)}&company_id={Uri.EscapeDataString(CompanyID)}"

            ' Create the HttpWebRequest object and configure it
            Dim request As HttpWebRequest = CType(WebRequest.Create(URL), HttpWebRequest)
            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"

            ' Write the POST data to the request stream
            Dim byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(postData)
            request.ContentLength = byteArray.Length
            Using dataStream As Stream = request.GetRequestStream()
                dataStream.Write(byteArray, 0, byteArray.Length)
            End Using

            ' Send the request and get the response
            Dim response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)

            ' Read and process the response
            Using reader As New StreamReader(response.GetResponseStream())
                Dim response_str As String = reader.ReadToEnd()
                ' The result is whatever the server returns as JSON; an empty body gives Nothing.
                Result = Newtonsoft.Json.JsonConvert.DeserializeObject(Of WebResponseMessage)(response_str)
            End Using
        Catch ex As Exception
            ' Handle any errors that might have occurred
            Return New WebResponseMessage With {
                .Status = "error",
                .Message = ex.Message
            }
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Plain GET with the table name as an escaped query parameter, returning the body as text.
    ''' Nothing is caught, so network errors and non-success statuses throw to the caller.
    ''' </summary>
    Function Get_Data_From_Tranet(Table As String) As String
        ' Prepare the GET request
        Dim Request As HttpWebRequest = CType(WebRequest.Create("https://server.example/get_tranet_table.php?table=" & Uri.EscapeDataString(Table)), HttpWebRequest)
        Request.Method = "GET"

        ' Get the response
        Dim Response As HttpWebResponse = CType(Request.GetResponse(), HttpWebResponse)

        ' Read and return the response as a string
        Using Reader As New StreamReader(Response.GetResponseStream())
            ' The reader is closed when the Using block ends, which happens after ReadToEnd has
            ' produced the return value.
            Return Reader.ReadToEnd() ' Return the data as a string
        End Using
    End Function

    ' Function to build "where" condition for SQL queries
    Public Function BuildWhereCondition(ByVal fieldName As String, ByVal value As String) As String
        ' Escape single quotes in the value by replacing ' with '' (SQL standard)
        Dim escapedValue As String = value.Replace("'", "''")
        ' Return the SQL where condition
        Return String.Format("{0} = '{1}'", fieldName, escapedValue)
    End Function

    ' Function to build "insert data" as a collection of field=value pairs (for insert)
    Public Function BuildInsertData(ByVal fieldValues As Dictionary(Of String, String)) As String
        ' Build the insert data string for SQL (without quotes around values)
        Dim insertData As New List(Of String)()
        ' Iterates in dictionary order. Values are written unquoted with single quotes doubled,
        ' for example ("name", "O'Neil") becomes name=O''Neil. An empty dictionary yields "", and
        ' a Nothing value throws NullReferenceException.
        For Each kvp In fieldValues
            ' Escape any single quotes in the value
            Dim escapedValue As String = kvp.Value.Replace("'", "''")
            ' The key is written as given, without escaping.
            insertData.Add(String.Format("{0}={1}", kvp.Key, escapedValue))
        Next
        ' Join the list of field=value pairs with commas
        Return String.Join(",", insertData)
    End Function

    ' Function to build "update data" as a collection of field=value pairs (for update)
    Public Function BuildUpdateData(ByVal fieldValues As Dictionary(Of String, String)) As String
        ' Build the update data string for SQL (with quotes around values)
        Dim updateData As New List(Of String)()
        ' Same iteration and escaping as BuildInsertData, but each value is wrapped in single
        ' quotes. For example ("a", "x") and ("b", "it's") become a='x',b='it''s'.
        For Each kvp In fieldValues
            ' Escape any single quotes in the value
            Dim escapedValue As String = kvp.Value.Replace("'", "''")
            ' Doubling the quote keeps an embedded apostrophe inside the quoted literal instead of
            ' ending it.
            updateData.Add(String.Format("{0}='{1}'", kvp.Key, escapedValue))
        Next
        ' Join the list of field=value pairs with commas
        Return String.Join(",", updateData)
    End Function


    ''' <summary>
    ''' Stores one key/value setting on the server and returns its deserialised reply. There is no
    ''' Try block, so failures reach the caller as exceptions, and an empty body gives Nothing.
    ''' </summary>
    Function Save_Setting_On_Server(Username As String, Password As String, Database As String, From_Database As String, Key As String, Value As String) As WebResponseMessage
        Dim result As WebResponseMessage = Nothing
        Dim url As String = "https://server.example/save_settings.php"

        ' Encode the parameters
        Dim data = $"user={Uri.EscapeDataString(Username)}&pass={Uri.EscapeDataString(Password)}&database_name={Uri.EscapeDataString(Database)}&from_database={Uri.EscapeDataString(From_Database)}&key={Uri.EscapeDataString(Key)}&value={Uri.EscapeDataString(Value)}"

        ' Create the HTTP request
        Dim request As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
        request.Method = "POST"
        request.ContentType = "application/x-www-form-urlencoded"

        ' Write data to the request stream
        Dim byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(data)
        request.ContentLength = byteArray.Length

        ' The request stream has to be written and closed before GetResponse is called, which the
        ' Using block guarantees.
        Using dataStream As Stream = request.GetRequestStream()
            dataStream.Write(byteArray, 0, byteArray.Length)
        End Using

        ' Get the response from the server
        Dim response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)

        ' Read and process the response
        Using reader As New StreamReader(response.GetResponseStream())
            Dim responseStr As String = reader.ReadToEnd()
            result = Newtonsoft.Json.JsonConvert.DeserializeObject(Of WebResponseMessage)(responseStr)
        End Using

        Return result
    End Function

    ''' <summary>
    ''' Returns the SHA-256 of the UTF-8 bytes of input as 64 lowercase hex characters. A Nothing
    ''' input throws ArgumentNullException from GetBytes.
    ''' </summary>
    Function SHA256Hash(ByVal input As String) As String
        Using hasher As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create()
            Dim bytes = hasher.ComputeHash(System.Text.Encoding.UTF8.GetBytes(input))  ' Convert input to bytes and hash it
            Dim sb As New System.Text.StringBuilder()

            ' Convert each byte in the hash to a hexadecimal string
            For Each b As Byte In bytes
                ' "x2" pads to two lowercase digits, so byte 10 becomes "0a" and the result always
                ' has 2 characters per byte.
                sb.Append(b.ToString("x2"))
            Next

            Return sb.ToString()  ' Return the resulting hash string
        End Using
    End Function

    ''' <summary>
    ''' Formats with the given pattern under the current culture, and returns an empty string when
    ''' there is no date.
    ''' </summary>
    Function FormatNullableDate(nullableDate As Date?, format As String) As String
        If Not nullableDate.HasValue Then
            Return ""  ' or any other default value you prefer
        End If
        Return nullableDate.Value.ToString(format)
    End Function

    ''' <summary>
    ''' Counts days from TestDate to the expiry date. It uses the connection's own Expire_Date
    ''' unless the company has a ParentAccountent, in which case the parent connection's date
    ''' applies. TimeSpan.Days drops the fractional day toward zero: 10.5 days ahead gives 10 and
    ''' 1.5 days past gives -1.
    ''' </summary>
    Function DaysLeft(Company As User_Connection, TestDate As Date) As Integer
        If Company.Company.ParentAccountent Is Nothing Then
            ' Calling .Value on a nullable with no value throws InvalidOperationException, so the
            ' expiry date must be set.
            Return (Company.Expire_Date.Value - TestDate).Days
        End If

        Return (Company.Company.ParentAccountent.Parent_Connection.Expire_Date.Value - TestDate).Days
    End Function

    ''' <summary>
    ''' Guid.TryParse accepts the standard layouts, such as 32 plain hex digits, hyphenated, or
    ''' wrapped in braces or parentheses. The empty check returns False before parsing.
    ''' </summary>
    Function IsGuid(value As String) As Boolean
        Dim result As Guid
        Return Not String.IsNullOrEmpty(value) AndAlso Guid.TryParse(value, result)
    End Function

    Function IsValidGuid(value As String) As Boolean
        ' Gives the same results as IsGuid, since TryParse already returns False for Nothing or
        ' "". The parsed value is discarded.
        Return Guid.TryParse(value, Nothing)
    End Function

    Function IsValidEmail(email As String) As Boolean
        If String.IsNullOrEmpty(email) Then
            Return False
        End If

        Dim pattern As String = "^[a-zA-Z0-9._%+-]+@[a-zA-Z0-9.-]+\.[a-zA-Z]{2,}$"  ' Basic email regex
        Return System.Text.RegularExpressions.Regex.IsMatch(email, pattern)
    End Function

    ' Function to return the current datetime in SQL format (yyyy-MM-dd HH:mm:ss)
    Function NowTimeSql() As String
        ' Uses local machine time, and ':' follows the current culture's time separator.
        Return DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")
    End Function

    ' Function to return the current time in SQL format (HH:mm:ss)
    Function NowJustTimeSql() As String
        ' Local time only, 24-hour, with no date part.
        Return DateTime.Now.ToString("HH:mm:ss")
    End Function

    ''' <summary>
    ''' Each entry is a three-digit code, one space and a name, so the code is the text before the
    ''' first space. "999 N/A" sits among the real entries. The list is not sorted by code, and
    ''' being public and mutable it can be changed by any caller.
    ''' </summary>
    Public listComunities_MK As List(Of String) = New List(Of String) From {
        "183 ЧАИР",
        "178 ЃОРЧЕ ПЕТРОВ",
        "185 ГРАД СКОПЈЕ",
        "175 АЕРОДРОМ",
        "103 БИТОЛА",
        "152 ОХРИД",
        "153 ПЕТРОВЕЦ",
        "999 N/A",
        "181 САРАЈ",
        "164 СОПИШТЕ",
        "167 СТУДЕНИЧАНИ",
        "173 ЧУЧЕР - САНДЕВО",
        "184 ШУТО ОРИЗАРИ",
        "147 МОГИЛА",
        "149 НОВАЦИ",
        "122 ДЕМИР ХИСАР",
        "140 КРУШЕВО",
        "119 ДЕБАРЦА",
        "124 ДОЛНЕНИ",
        "139 КРИВОГАШТАНИ",
        "160 РЕСЕН",
        "165 СТРУГА",
        "110 ВЕВЧАНИ",
        "114 ВРАПЧИШТЕ",
        "144 МАВРОВО И РОСТУША",
        "118 ДЕБАР",
        "170 ЦЕНТАР ЖУПА",
        "113 ВРАНЕШТИЦА",
        "125 ДРУГОВО",
        "127 ЗАЈАС",
        "151 ОСЛОМЕЈ",
        "145 МАКЕДОНСКИ БРОД",
        "155 ПЛАСНИЦА",
        "105 БОГОВИЊЕ",
        "107 БРВЕНИЦА",
        "126 ЖЕЛИНО",
        "131 ЈЕГУНОВЦЕ",
        "168 ТЕАРЦЕ",
        "169 ТЕТОВО",
        "116 ГОСТИВАР",
        "134 КИЧЕВО",
        "102 БЕРОВО",
        "154 ПЕХЧЕВО",
        "112 ВИНИЦА",
        "120 ДЕЛЧЕВО",
        "146 МАКЕДОНСКА КАМЕНИЦА",
        "136 КОЧАНИ",
        "129 ЗРНОВЦИ",
        "172 ЧЕШИНОВО - ОБЛЕШЕВО",
        "137 КРАТОВО",
        "138 КРИВА ПАЛАНКА",
        "159 РАНКОВЦЕ",
        "142 ЛИПКОВО",
        "162 СТАРО НАГОРИЧАНЕ",
        "157 ПРОБИШТИП",
        "158 РАДОВИШ",
        "135 КОНЧЕ",
        "163 СВЕТИ НИКОЛЕ",
        "143 ЛОЗОВО",
        "106 БОСИЛОВО",
        "109 ВАСИЛЕВО",
        "150 НОВО СЕЛО",
        "133 КАРБИНЦИ",
        "174 ШТИП",
        "141 КУМАНОВО",
        "166 СТРУМИЦА",
        "108 ВАЛАНДОВО",
        "117 ГРАДСКО",
        "171 ЧАШКА",
        "104 БОГДАНЦИ",
        "123 ДОЈРАН",
        "161 РОСОМАН",
        "148 НЕГОТИНО",
        "121 ДЕМИР КАПИЈА",
        "132 КАВАДАРЦИ",
        "111 ВЕЛЕС",
        "115 ГЕВГЕЛИЈА",
        "101 АРАЧИНОВО",
        "128 ЗЕЛЕНИКОВО",
        "130 ИЛИНДЕН",
        "180 КИСЕЛА ВОДА",
        "156 ПРИЛЕП",
        "176 БУТЕЛ",
        "177 ГАЗИ БАБА",
        "179 КАРПОШ",
        "182 ЦЕНТАР"
    }

    ''' <summary>
    ''' Marks every distinct item Number as fiscalised in the current year's sale items table and,
    ''' for companies with production, in the production table too. The year part of the table name
    ''' comes from the current clock, not from the items.
    ''' </summary>
    Sub Fiscalize(Company As Company, Items As List(Of DocumentXItem))
        ' Use a list to store processed numbers and prevent duplicates
        Dim numbers As New List(Of Integer)

        ' Loop through the items and extract unique numbers
        For Each i As DocumentXItem In Items
            ' Collects each Number once. For items numbered 5, 7, 5 the list becomes 5, 7.
            If Not numbers.Contains(i.Number) Then
                numbers.Add(i.Number)
            End If
        Next

        ' Build a condition string for the query
        Dim where As String = ""

        ' Builds an OR chain; for numbers 5 and 7 the condition is "number = 5 or number = 7". The
        ' numbers are Integers, so no quoting is needed.
        For Each number As Integer In numbers
            where &= If(where.Length > 0, " or ", "") & "number = " & number

            ' Prepare the update data
            Dim update_data As New List(Of Insert_Pair)
            update_data.Add(New Insert_Pair With {.Column = "fiscal", .Value = "1"})
        Next
        ' Both statements target tables suffixed with this year, so items from another year are
        ' not matched by these updates.
        Dim Year = Date.Now.Year
        ' Run the update query for sale_items
        Company.RunQuery("update sale_items_" & Year & " set fiscal = 1 where " & where & ";", "", "")

        ' Run the update query for production
        If Company.Have_Production Then
            ' Reuses the same condition, so production rows get fiscal = 1 for the same numbers
            ' only when Have_Production is True.
            Company.RunQuery("update production_" & Year & " set fiscal = 1 where " & where & ";", "", "")
        End If

    End Sub
End Module
