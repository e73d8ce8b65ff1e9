' A user control for a fiscal device that lets the user pick the device and COM port, then start
' device operations such as daily closing, cash in/out and a periodical report. Choices are loaded
' from and saved back through LegacyFiscalDeviceOperations, with the _isInitializing flag keeping
' programmatic selection changes from being saved again. Each operation button goes through
' RunOperationAsync, which disables the inputs, runs the call on a worker thread and shows the
' returned text or the exception message in the status line. Closing is never done here; the host
' must handle CloseRequested.
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Namespace Controls.Financial
Partial Public Class FiscalDeviceMain
    Inherits UserControl

    ''' <summary>
    ''' Raised by the close button and by Enter; the host decides how to close.
    ''' </summary>
    Public Event CloseRequested()

    ''' <summary>
    ''' True while combo boxes are being filled, so their SelectionChanged handlers return without
    ''' saving.
    ''' </summary>
    Private _isInitializing As Boolean
    ''' <summary>
    ''' Light blue for normal status and light red for errors; both are chosen in UpdateStatus.
    ''' </summary>
    Private ReadOnly _statusBrush As Brush = New SolidColorBrush(Color.FromRgb(159, 209, 226))
    Private ReadOnly _errorBrush As Brush = New SolidColorBrush(Color.FromRgb(255, 149, 149))

    Public Sub New()


        ' This call is required by the designer.
        InitializeComponent()
        ' Digit filtering is wired to the inner ContentTextBox because that is where typing and
        ' pasting happen.
        AddHandler AmountTextBox.ContentTextBox.PreviewTextInput, AddressOf IntegerTextBox_PreviewTextInput
        DataObject.AddPastingHandler(AmountTextBox.ContentTextBox, AddressOf IntegerTextBox_Pasting)

        AddHandler Loaded, AddressOf FiscalDeviceMain_Loaded

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub FiscalDeviceMain_Loaded(sender As Object, e As RoutedEventArgs)
        ' Loaded can fire again when the control is re-added to the visual tree; the flag skips a
        ' run that is already in progress.
        If _isInitializing Then Return
        _isInitializing = True

        LoadDeviceOptions()
        LoadComPorts()
        FromDatePicker.SelectedDate = Today.AddDays(-7)
        ToDatePicker.SelectedDate = Today
        UpdateStatus("Подготвено за работа.")
        _isInitializing = False
        Focus()
        ' Focus lands on the close button, so Enter closes the control through
        ' UserControl_PreviewKeyDown.
        Keyboard.Focus(CloseButton)
    End Sub

    Private Sub CloseButton_Click(sender As Object, e As RoutedEventArgs)
        RaiseEvent CloseRequested()
    End Sub

    Private Sub TitleBarBorder_MouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        If e.LeftButton = System.Windows.Input.MouseButtonState.Pressed Then
            Dim parentWindow As Window = Window.GetWindow(Me)
            If parentWindow IsNot Nothing Then
                ' DragMove throws if the left button is no longer down when it runs, so the
                ' exception is swallowed.
                Try
                    parentWindow.DragMove()
                    e.Handled = True
                Catch
                End Try
            End If
        End If
    End Sub

    Private Sub DeviceComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If _isInitializing Then Return
        Dim selectedDevice = TryCast(DeviceComboBox.SelectedItem, LegacyFiscalDeviceOperations.DeviceOption)
        If selectedDevice Is Nothing Then
            Return
        End If

        LegacyFiscalDeviceOperations.SaveSelectedDevice(selectedDevice.SettingValue)
        UpdateStatus($"Избран уред: {selectedDevice.DisplayName}.")
    End Sub

    Private Sub ComPortComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If _isInitializing Then Return
        Dim selectedPort = TryCast(ComPortComboBox.SelectedItem, String)
        If selectedPort Is Nothing Then Return

        LegacyFiscalDeviceOperations.SaveComPort(selectedPort)
        UpdateStatus($"Зачувана COM порта: {selectedPort}.")
    End Sub

    Private Sub RefreshPortsButton_Click(sender As Object, e As RoutedEventArgs)
        LoadComPorts()
        UpdateStatus("COM портите се освежени.")
    End Sub

    Private Sub LoadDeviceOptions()
        Dim devices As List(Of LegacyFiscalDeviceOperations.DeviceOption) = LegacyFiscalDeviceOperations.GetAvailableDevices()
        DeviceComboBox.ItemsSource = devices
        ' GetSelectedDevice is called for each item. If no item matches the saved value, the
        ' selection is cleared.
        DeviceComboBox.SelectedItem = devices.FirstOrDefault(Function(x) x.SettingValue = LegacyFiscalDeviceOperations.GetSelectedDevice().SettingValue)
    End Sub

    Private Sub LoadComPorts()
        Dim selectedPortValue As String = LegacyFiscalDeviceOperations.GetSavedComPort()
        Dim availablePorts As List(Of String) = LegacyFiscalDeviceOperations.GetAvailableComPorts()
        ' Suppresses ComPortComboBox_SelectionChanged so that filling and selecting ports does not
        ' save them again.
        _isInitializing = True

        ' WPF does not allow changes to Items while ItemsSource is set, so it is cleared first.
        ComPortComboBox.ItemsSource = Nothing
        ComPortComboBox.Items.Clear()
        For Each portName As String In availablePorts
            ComPortComboBox.Items.Add(portName)
        Next
        ' A saved port that is not present now is still listed, so the saved choice stays visible.
        ' Example: available COM1, COM3 and saved COM5 give the items COM1, COM3, COM5, with COM5
        ' selected.
        If Not String.IsNullOrWhiteSpace(selectedPortValue) AndAlso Not availablePorts.Contains(selectedPortValue) Then
            ComPortComboBox.Items.Add(selectedPortValue)
        End If

        If Not String.IsNullOrWhiteSpace(selectedPortValue) Then
            ComPortComboBox.SelectedItem = selectedPortValue
        ElseIf ComPortComboBox.Items.Count > 0 Then
            ComPortComboBox.SelectedIndex = 0
        Else
            ComPortComboBox.SelectedIndex = -1
        End If
        _isInitializing = False
    End Sub

    Private Function ParseAmount() As Integer?
        Dim amount As Integer
        ' Surrounding spaces are trimmed. Zero, negative and non-numeric text are all rejected,
        ' and so is text beyond Integer's range, because TryParse fails on it.
        If Not Integer.TryParse(If(AmountTextBox.ContentTextBox.Text, String.Empty).Trim(), amount) OrElse amount <= 0 Then
            UpdateStatus("Внесете валидна сума поголема од нула.", True)
            Return Nothing
        End If

        Return amount
    End Function

    Private Sub IntegerTextBox_PreviewTextInput(sender As Object, e As TextCompositionEventArgs)
        ' Marking the input handled drops it, so a keystroke reaches the box only if every
        ' character is a digit.
        e.Handled = Not IsIntegerText(e.Text)
    End Sub

    Private Sub IntegerTextBox_Pasting(sender As Object, e As DataObjectPastingEventArgs)
        If Not e.DataObject.GetDataPresent(DataFormats.Text) Then
            e.CancelCommand()
            Return
        End If

        ' A paste is cancelled as a whole if any character is not a digit, for example "12a".
        If Not IsIntegerText(TryCast(e.DataObject.GetData(DataFormats.Text), String)) Then
            e.CancelCommand()
        End If
    End Sub

    Private Shared Function IsIntegerText(text As String) As Boolean
        ' Empty text counts as not an integer, so an empty paste or composition is blocked.
        If String.IsNullOrEmpty(text) Then Return False

        For Each character As Char In text
            If Not Char.IsDigit(character) Then
                Return False
            End If
        Next

        Return True
    End Function

    Private Sub UpdateStatus(message As String, Optional isError As Boolean = False)
        StatusTextBlock.Foreground = If(isError, _errorBrush, _statusBrush)
        StatusTextBlock.Text = message
    End Sub

    ''' <summary>
    ''' Turns every input and operation button off while an operation runs, so a second device call
    ''' cannot start until the first one ends.
    ''' </summary>
    Private Sub SetButtonsEnabled(isEnabled As Boolean)
        DeviceComboBox.IsEnabled = isEnabled
        ComPortComboBox.IsEnabled = isEnabled
        RefreshPortsButton.IsEnabled = isEnabled
        AmountTextBox.IsEnabled = isEnabled
        FromDatePicker.IsEnabled = isEnabled
        ToDatePicker.IsEnabled = isEnabled
        DailyClosingButton.IsEnabled = isEnabled
        ControlBillButton.IsEnabled = isEnabled
        SetDateTimeButton.IsEnabled = isEnabled
        CashInButton.IsEnabled = isEnabled
        CashOutButton.IsEnabled = isEnabled
        PeriodicalReportButton.IsEnabled = isEnabled
    End Sub

    Private Sub UserControl_PreviewKeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.PreviewKeyDown
        ' Enter anywhere inside the control closes it. Marking it handled keeps the focused child
        ' from also acting on it.
        If e.Key = Key.Enter Then
            e.Handled = True
            RaiseEvent CloseRequested()
        End If
    End Sub

    Private Async Sub DailyClosingButton_Click(sender As Object, e As RoutedEventArgs)
        Await RunOperationAsync(Function() LegacyFiscalDeviceOperations.RunDailyClosing())
    End Sub

    Private Async Sub ControlBillButton_Click(sender As Object, e As RoutedEventArgs)
        Await RunOperationAsync(Function() LegacyFiscalDeviceOperations.RunControlBill())
    End Sub

    Private Async Sub SetDateTimeButton_Click(sender As Object, e As RoutedEventArgs)
        Await RunOperationAsync(Function() LegacyFiscalDeviceOperations.RunSetDateTime())
    End Sub

    Private Async Sub CashInButton_Click(sender As Object, e As RoutedEventArgs)
        ' The amount is read on the UI thread before the lambda runs on a worker thread, where
        ' controls must not be touched.
        Dim amount As Integer? = ParseAmount()
        If Not amount.HasValue Then Return

        Await RunOperationAsync(Function() LegacyFiscalDeviceOperations.RunCashIn(amount.Value))
    End Sub

    Private Async Sub CashOutButton_Click(sender As Object, e As RoutedEventArgs)
        Dim amount As Integer? = ParseAmount()
        If Not amount.HasValue Then Return

        Await RunOperationAsync(Function() LegacyFiscalDeviceOperations.RunCashOut(amount.Value))
    End Sub

    Private Async Sub PeriodicalReportButton_Click(sender As Object, e As RoutedEventArgs)
        If Not FromDatePicker.SelectedDate.HasValue OrElse Not ToDatePicker.SelectedDate.HasValue Then
            UpdateStatus("Изберете датум од и датум до.", True)
            Return
        End If

        ' The time part is dropped, so only calendar dates are passed. The order of the two dates
        ' is not checked here.
        Dim fromDate As Date = FromDatePicker.SelectedDate.Value.Date
        Dim toDate As Date = ToDatePicker.SelectedDate.Value.Date
        Await RunOperationAsync(Function() LegacyFiscalDeviceOperations.RunPeriodicalReport(fromDate, toDate))
    End Sub

    Private Async Function RunOperationAsync(operation As Func(Of String)) As Task
        Try
            SetButtonsEnabled(False)
            UpdateStatus("Извршување...")
            ' The operation runs on the thread pool, so it must not access controls. Its returned
            ' string becomes the status text.
            Dim statusMessage As String = Await Task.Run(operation)
            UpdateStatus(statusMessage)
        Catch ex As Exception
            ' Any failure from the device call is shown in the error colour instead of being
            ' rethrown into the Async Sub handler.
            UpdateStatus(ex.Message, True)
        Finally
            ' Runs on success and on failure, so the inputs are always enabled again.
            SetButtonsEnabled(True)
        End Try
    End Function
End Class
End Namespace
