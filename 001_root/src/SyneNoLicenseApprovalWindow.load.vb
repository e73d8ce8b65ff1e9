' Loads the pending license requests from the server into the grid and carries out approve or
' reject decisions on the selected request. Window_Loaded and the refresh button both go through
' LoadPendingAsync, which locks the refresh button and shows a wait cursor while the list is
' fetched. Approve checks the expiry date and the binding type, while reject only asks for
' confirmation, and both then call ModerateAsync. ModerateAsync is guarded by the shared
' _moderating flag. For approvals it signs a license envelope and runs BeforeApproval, then it
' sends the decision, checks that the server echoed it and reloads the list.
Imports System.Diagnostics
Imports System.Windows
Imports System.Windows.Input
Imports TranslateX

Partial Public Class SyneNoLicenseApprovalWindow
    Private Async Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        ApplyTranslations()
        WriteDiagnostic($"License approval window opened. WindowsUser={Environment.UserDomainName}\{Environment.UserName}; ProcessId={Environment.ProcessId}; RootAssembly={GetType(SyneNoLicenseApprovalWindow).Assembly.Location}")
        ' The expiry defaults to one year from today, so a window opened on 10 March proposes 10
        ' March of the next year; the approve handler refuses any past date.
        ValidUntilDatePicker.SelectedDate = Date.Today.AddYears(1)
        Await LoadPendingAsync()
    End Sub

    Private Async Sub RefreshButton_Click(sender As Object, e As RoutedEventArgs)
        Await LoadPendingAsync()
    End Sub

    Private Async Function LoadPendingAsync() As Task
        Try
            RefreshButton.IsEnabled = False
            Mouse.OverrideCursor = Cursors.Wait
            StatusTextBlock.Text = TextTranslationData.Translate("Се читаат барањата...", TranslationManager.CurrentLanguage)
            ' The credentials come from the window's public properties. The assembly version is
            ' passed as a string, or as Nothing when no version is available.
            Dim requests = Await LicenseRequestApi.ListPendingAsync(CurrentUsername, CurrentPassword, GetType(SyneNoLicenseApprovalWindow).Assembly.GetName().Version?.ToString())
            ' The result is materialized once, so the row count in the status text and the rows in
            ' the grid come from the same snapshot.
            Dim rows = requests.ToList()
            RequestsDataGrid.ItemsSource = rows
            ClearDetails()
            ' When there are requests, the status reads as the title followed by the count, for
            ' example "Title: 3".
            StatusTextBlock.Text = If(rows.Count = 0, TextTranslationData.Translate("Нема барања што чекаат одлука.", TranslationManager.CurrentLanguage), $"{TitleTextBlock.Text}: {rows.Count}")
        Catch ex As Exception
            ' On failure the grid is emptied, so no stale row stays selectable for a decision.
            RequestsDataGrid.ItemsSource = Nothing
            ClearDetails()
            StatusTextBlock.Text = ex.Message
            Trace.TraceError($"Failed to load pending license requests. {ex}")
        Finally
            ' Runs on both success and failure, so the cursor and the refresh button are always
            ' restored.
            RefreshButton.IsEnabled = True
            Mouse.OverrideCursor = Nothing
        End Try
    End Function

    Private Async Sub ApproveButton_Click(sender As Object, e As RoutedEventArgs)
        Dim item = TryCast(RequestsDataGrid.SelectedItem, PendingLicenseRequest)
        Dim validUntil = ValidUntilDatePicker.SelectedDate
        ' Does nothing when no request is selected or the date picker has been cleared.
        If item Is Nothing OrElse Not validUntil.HasValue Then
            Return
        End If
        ' Only the date parts are compared, so choosing today's date is accepted.
        If validUntil.Value.Date < Date.Today Then
            MessageBox.Show(TextTranslationData.Translate("Датумот на дозволата не смее да биде истечен.", TranslationManager.CurrentLanguage), Title, MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If
        ' Any binding type other than an exact, case-sensitive match needs an explicit Yes before
        ' approval continues.
        If Not String.Equals(item.BindingType, "tpm-ecdsa-p256", StringComparison.Ordinal) Then
            Dim answer = MessageBox.Show(TextTranslationData.Translate("Компјутерот нема TPM врзување. Дали сепак да се одобри?", TranslationManager.CurrentLanguage), Title, MessageBoxButton.YesNo, MessageBoxImage.Warning)
            If answer <> MessageBoxResult.Yes Then
                Return
            End If
        End If
        Await ModerateAsync(item, "approved")
    End Sub

    Private Async Sub RejectButton_Click(sender As Object, e As RoutedEventArgs)
        Dim item = TryCast(RequestsDataGrid.SelectedItem, PendingLicenseRequest)
        If item Is Nothing OrElse MessageBox.Show(TextTranslationData.Translate("Да се одбие избраното барање?", TranslationManager.CurrentLanguage), Title, MessageBoxButton.YesNo, MessageBoxImage.Question) <> MessageBoxResult.Yes Then
            Return
        End If
        Await ModerateAsync(item, "rejected")
    End Sub

    Private Async Function ModerateAsync(item As PendingLicenseRequest, decision As String) As Task
        ' Guards against re-entry. A second click while a decision is still pending returns at
        ' once. The check and the set both run on the UI thread before the first Await, so two
        ' clicks cannot interleave here.
        If _moderating Then Return
        _moderating = True
        ' The note and the date are read before the controls are disabled. The date is only used
        ' on the approval path. GetValueOrDefault gives the default DateTime if the picker is
        ' empty.
        Dim note = AdminNoteTextBox.Text
        Dim validDate = ValidUntilDatePicker.SelectedDate.GetValueOrDefault().Date
        ' The stage is both the translation key shown to the user and the label in the diagnostic
        ' log. It is updated before each step, so the catch block reports the step that failed.
        Dim stage = "Подготовка на дозволата"
        Try
            ApproveButton.IsEnabled = False
            RejectButton.IsEnabled = False
            RefreshButton.IsEnabled = False
            RequestsDataGrid.IsEnabled = False
            ValidUntilDatePicker.IsEnabled = False
            AdminNoteTextBox.IsEnabled = False
            Mouse.OverrideCursor = Cursors.Wait
            WriteDiagnostic($"License moderation started. RequestId={item.Id}; Decision={decision}.")
            Dim licenseEnvelopeJson As String = Nothing
            If decision = "approved" Then
                Dim request As New SyneNoLicenseRequest With {
                    .ProductCode = item.ProductCode,
                    .MachineId = item.MachineId,
                    .BindingType = item.BindingType,
                    .ClientPublicKey = item.ClientPublicKey,
                    .CreatedUtc = item.RequestedAtUtc,
                    .RequestNonce = item.RequestNonce
                }
                stage = "Потпишување на дозволата"
                StatusTextBlock.Text = TextTranslationData.Translate(stage, TranslationManager.CurrentLanguage)
                WriteDiagnostic($"License moderation stage=sign. RequestId={item.Id}.")
                ' Signing runs on a thread-pool thread so the window stays responsive. For
                ' rejections the envelope stays Nothing when it is sent to the server.
                licenseEnvelopeJson = Await Task.Run(Function() SyneNoOfflineLicense.CreateLicenseEnvelopeJson(request, item.CompanyId, item.CompanyGuid, item.CompanyName, item.DatabaseName, validDate, Nothing, AddressOf WriteDiagnostic, item.ProductCode))
                stage = "Ажурирање на датумот на фирмата"
                WriteDiagnostic($"License moderation stage=company-date. RequestId={item.Id}.")
                ' The optional callback runs after signing and before the server call. If it
                ' throws, the decision is never sent.
                Await Task.Run(Sub() BeforeApproval?.Invoke(item, validDate))
            End If
            stage = "Испраќање на одлуката до серверот"
            WriteDiagnostic($"License moderation stage=server. RequestId={item.Id}.")
            Dim status = Await LicenseRequestApi.ModerateAsync(CurrentUsername, CurrentPassword, item.Id, decision, note, licenseEnvelopeJson, GetType(SyneNoLicenseApprovalWindow).Assembly.GetName().Version?.ToString())
            ' The server has to echo the same request id and the same status, compared without
            ' regard to case. Anything else counts as a failure, and the list is not reloaded.
            If status.RequestId <> item.Id OrElse Not String.Equals(status.Status, decision, StringComparison.OrdinalIgnoreCase) Then
                Throw New InvalidOperationException(TextTranslationData.Translate("Серверот не ја потврди побараната одлука.", TranslationManager.CurrentLanguage))
            End If
            WriteDiagnostic($"License moderation confirmed. RequestId={item.Id}; Status={status.Status}.")
            Trace.TraceInformation($"License request moderated. RequestId={item.Id}; Decision={decision}; Operator={CurrentUsername}.")
            Await LoadPendingAsync()
        Catch ex As Exception
            ' The user sees the failed stage and the exception message, both passed through
            ' translation.
            StatusTextBlock.Text = TextTranslationData.Translate(stage, TranslationManager.CurrentLanguage) & ": " & TextTranslationData.Translate(ex.Message, TranslationManager.CurrentLanguage)
            WriteDiagnostic($"License moderation failed. RequestId={item.Id}; Decision={decision}; Stage={stage}; HResult=0x{ex.HResult:X8}.", ex)
            Trace.TraceError($"Failed to moderate license request. RequestId={item.Id}; Decision={decision}. {ex}")
        Finally
            _moderating = False
            RefreshButton.IsEnabled = True
            RequestsDataGrid.IsEnabled = True
            ValidUntilDatePicker.IsEnabled = True
            AdminNoteTextBox.IsEnabled = True
            ' Approve and Reject are re-enabled only if the grid still has a request selected.
            Dim hasSelection = TypeOf RequestsDataGrid.SelectedItem Is PendingLicenseRequest
            ApproveButton.IsEnabled = hasSelection
            RejectButton.IsEnabled = hasSelection
            Mouse.OverrideCursor = Nothing
        End Try
    End Function

End Class
