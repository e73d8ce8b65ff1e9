' Shows a blocked-function notice while the app runs in demo mode and lets the user load a company
' license to lift the restriction. The constructor stores the connection and the trimmed texts,
' then fills every label in the current language through Tr. The continue button downloads the
' company license status. Only an approved status with a signed envelope goes on: the envelope is
' stored, then checked against the connection, and only if both steps pass is demo mode turned off
' and the dialog closed with a true result. Every other outcome keeps the window open, shows a
' message and enables the button again.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Partial Public Class SyneNoDemoRestrictionWindow
    Inherits Window

    Private Const DefaultMaximumAttempts As Integer = 10
    Private ReadOnly _connection As User_Connection
    Private ReadOnly _blockedFunction As String
    Private ReadOnly _detail As String
    Private ReadOnly _appVersion As String
    ''' <summary>
    ''' Cleared when a pending status arrives.
    ''' </summary>
    Private _reapplyArmed As Boolean
    Private _identityRenewalArmed As Boolean
    ''' <summary>
    ''' Starts as an invalid result, so a caller that reads it after the window was dismissed or
    ''' closed gets an invalid license.
    ''' </summary>
    Public Property LicenseResult As OfflineLicenseValidationResult = New OfflineLicenseValidationResult With {
        .IsValid = False,
        .Message = "Демо ограничување."
    }

    Public Sub New(connection As User_Connection, blockedFunction As String, detail As String, appVersion As String)
        InitializeComponent()
        _connection = connection
        ' A null or whitespace-only value becomes an empty string, so ApplyTranslations treats it
        ' as no function given.
        _blockedFunction = If(blockedFunction, String.Empty).Trim()
        _detail = If(detail, String.Empty).Trim()
        _appVersion = appVersion

        ApplyTranslations()
    End Sub

    Private Sub ApplyTranslations()
        Dim language = TranslateX.TranslationManager.CurrentLanguage
        Title = Tr("", language)
        TitleTextBlock.Text = Tr("", language)
        BlockedLabelTextBlock.Text = Tr("", language)
        ' When no function is named, a generic phrase is translated and shown in its place.
        BlockedFunctionTextBlock.Text = Tr(If(String.IsNullOrWhiteSpace(_blockedFunction), "Оваа функција", _blockedFunction), language)
        ExplanationTextBlock.Text = Tr("", language)
        ' The detail is added after a blank line, and only when it has text.
        If Not String.IsNullOrWhiteSpace(_detail) Then
            ExplanationTextBlock.Text &= Environment.NewLine & Environment.NewLine & Tr(_detail, language)
        End If
        StatusTextBlock.Text = Tr("", language)
        ContinueLicenseButton.Content = Tr("", language)
        DismissButton.Content = Tr("", language)
    End Sub

    Private Shared Function Tr(text As String, language As TranslateX.LanguageX) As String
        Return TranslateX.TextTranslationData.Translate(text, language)
    End Function

    ''' <summary>
    ''' Status text is trimmed and lower-cased first, so " Approved" goes to the approved branch.
    ''' Any status other than the three known ones enables the button again so the user can retry.
    ''' </summary>
    Private Sub HandleSubmittedStatus(status As LicenseRequestStatus)
        Select Case NormalizeStatus(status.Status)
            Case "approved"
                ApplyApprovedLicense(status)
            Case "pending"
                _reapplyArmed = False
                ShowPending(status)
            Case "limit_reached"
                ShowLimitReached(status)
            Case Else
                StatusTextBlock.Text = Tr("Новото барање не е испратено.", TranslateX.TranslationManager.CurrentLanguage)
                ContinueLicenseButton.IsEnabled = True
        End Select
    End Sub

    ''' <summary>
    ''' Three checks run in order: the envelope is present, it is stored, and it validates for this
    ''' connection. The first one that fails shows its message, enables the button again and returns
    ''' without closing.
    ''' </summary>
    Private Sub ApplyApprovedLicense(status As LicenseRequestStatus)
        If String.IsNullOrWhiteSpace(status.LicenseEnvelope) Then
            StatusTextBlock.Text = Tr("Одобрувањето не содржи потпишана дозвола.", TranslateX.TranslationManager.CurrentLanguage)
            ContinueLicenseButton.IsEnabled = True
            Return
        End If

        Dim storeResult = OfflineLicenseGuard.StoreApprovedLicense(status.LicenseEnvelope)
        If Not storeResult.IsValid Then
            StatusTextBlock.Text = storeResult.Message
            ContinueLicenseButton.IsEnabled = True
            Return
        End If

        ' Validation runs only after the envelope has been stored.
        Dim result = OfflineLicenseGuard.ValidateForConnection(_connection)
        If Not result.IsValid Then
            StatusTextBlock.Text = result.Message
            ContinueLicenseButton.IsEnabled = True
            Return
        End If

        CompleteWithLicense(result)
    End Sub

    ''' <summary>
    ''' Demo mode is cleared both globally and for this connection. Setting DialogResult to True
    ''' closes a window that was opened with ShowDialog.
    ''' </summary>
    Private Sub CompleteWithLicense(result As OfflineLicenseValidationResult)
        SyneNoDemoUsageGuard.SetGlobalDemoMode(False)
        SyneNoDemoUsageGuard.SetDemoMode(_connection, False)
        LicenseResult = result
        StatusTextBlock.Text = Tr("Дозволата е одобрена и веднаш е применета.", TranslateX.TranslationManager.CurrentLanguage)
        DialogResult = True
    End Sub

    Private Sub ShowPending(status As LicenseRequestStatus)
        StatusTextBlock.Text = Tr("Барањето веќе е испратено и сè уште чека одлука.", TranslateX.TranslationManager.CurrentLanguage) & Environment.NewLine & AttemptText(status)
        ' The button text changes so a second click asks for the status again.
        ContinueLicenseButton.Content = Tr("Провери повторно", TranslateX.TranslationManager.CurrentLanguage)
        ContinueLicenseButton.IsEnabled = True
    End Sub

    Private Sub ShowLimitReached(status As LicenseRequestStatus)
        StatusTextBlock.Text = Tr("Достигнат е максимумот од 10 барања за оваа фирма и компјутер.", TranslateX.TranslationManager.CurrentLanguage) & Environment.NewLine & AttemptText(status)
        ' The button stays disabled, so no further request can be made from this window.
        ContinueLicenseButton.IsEnabled = False
    End Sub

    Private Shared Function NormalizeStatus(status As String) As String
        Return If(status, String.Empty).Trim().ToLowerInvariant()
    End Function

    Private Shared Function CanSubmit(status As LicenseRequestStatus) As Boolean
        ' A non-positive MaxAttempts falls back to 10. For example, with MaxAttempts 0 and
        ' AttemptCount 9 the result is True, and with AttemptCount 10 it is False.
        Dim maximumAttempts = If(status.MaxAttempts > 0, status.MaxAttempts, DefaultMaximumAttempts)
        Return status.AttemptCount < maximumAttempts
    End Function

    Private Shared Function AttemptText(status As LicenseRequestStatus) As String
        ' For example, AttemptCount 3 with MaxAttempts 0 shows the translated label followed by
        ' "3/10".
        Dim maximumAttempts = If(status.MaxAttempts > 0, status.MaxAttempts, DefaultMaximumAttempts)
        Dim attemptsUsedText = TranslateX.TextTranslationData.Translate("Искористени барања", TranslateX.TranslationManager.CurrentLanguage)
        Return $"{attemptsUsedText}: {status.AttemptCount}/{maximumAttempts}"
    End Function

    Private Sub TitleBar_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        ' Lets the window be dragged by its title bar.
        If e.ChangedButton = MouseButton.Left Then
            DragMove()
        End If
    End Sub

    Private Sub CloseButton_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub

    Private Async Sub ContinueLicenseButton_Click(sender As Object, e As RoutedEventArgs)
        ' Both buttons are disabled while the download runs, so the user can neither send a second
        ' request nor dismiss the window mid-request. The Finally block enables them again on
        ' every path.
        ContinueLicenseButton.IsEnabled = False
        DismissButton.IsEnabled = False

        Try
            Dim companyLicense = Await LicenseRequestApi.DownloadCompanyAsync(_connection, _appVersion)
            ' Compared case-insensitively. Any non-approved status gets the same "no company
            ' license" message.
            If String.Equals(companyLicense.Status, "approved", StringComparison.OrdinalIgnoreCase) Then
                ApplyApprovedLicense(companyLicense)
            Else
                StatusTextBlock.Text = Tr("Нема издадена фирмена лиценца или немате пристап. Контактирајте го администраторот.", TranslateX.TranslationManager.CurrentLanguage)
            End If
        Catch ex As Exception
            ' The exception message is appended to the translated prefix, so the user sees the
            ' cause.
            StatusTextBlock.Text = Tr("Лиценцата не може да се преземе:", TranslateX.TranslationManager.CurrentLanguage) & " " & ex.Message
        Finally
            ContinueLicenseButton.IsEnabled = True
            DismissButton.IsEnabled = True
        End Try
    End Sub

    Private Async Function PollOrSubmitAsync(submitNew As Boolean) As Task(Of LicenseRequestStatus)
        ' Returns the company license status downloaded for this connection and app version.
        Return Await LicenseRequestApi.DownloadCompanyAsync(_connection, _appVersion)
    End Function

End Class
