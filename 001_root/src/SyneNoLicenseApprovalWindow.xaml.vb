' Holds the settings the caller supplies (credentials, a pre-approval callback and a diagnostic
' sink) and the UI helpers that the load and moderation logic relies on. It applies translated
' captions, fills the detail panel when a request is selected, and resets the panel and action
' buttons when nothing is selected.
Imports System.Windows.Controls
Imports TranslateX

Public Class SyneNoLicenseApprovalWindow
    Public Property CurrentUsername As String = ""
    Public Property CurrentPassword As String = ""
    Public Property BeforeApproval As Action(Of PendingLicenseRequest, DateTime)
    Public Property DiagnosticLog As Action(Of String, Exception)
    ''' <summary>
    ''' Set only while ModerateAsync is running. The selection handler reads it, so choosing a row
    ''' mid-decision cannot re-enable the action buttons.
    ''' </summary>
    Dim _moderating As Boolean

    Private Sub ApplyTranslations()
        Dim lang = TranslationManager.CurrentLanguage
        Title = TextTranslationData.Translate("Барања за дозволи", lang)
        TitleTextBlock.Text = TextTranslationData.Translate("Барања за дозволи", lang)
        RefreshButton.Content = TextTranslationData.Translate("Освежи", lang)
        CompanyColumn.Header = TextTranslationData.Translate("Фирма", lang)
        UserColumn.Header = TextTranslationData.Translate("Корисник", lang)
        RequestedColumn.Header = TextTranslationData.Translate("Побарано", lang)
        DetailTitleTextBlock.Text = TextTranslationData.Translate("Избери барање.", lang)
        ValidUntilLabel.Text = TextTranslationData.Translate("Дозволата да важи до", lang)
        NoteLabel.Text = TextTranslationData.Translate("Забелешка", lang)
        RejectButton.Content = TextTranslationData.Translate("Одбиј", lang)
        ApproveButton.Content = TextTranslationData.Translate("Одобри", lang)
    End Sub

    Private Sub RequestsDataGrid_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim item = TryCast(RequestsDataGrid.SelectedItem, PendingLicenseRequest)
        If item Is Nothing Then
            ClearDetails()
            Return
        End If

        ' Only the code "magmat.material" shows as Magmat 5; every other product code shows as
        ' Syneno 2.
        DetailTitleTextBlock.Text = item.CompanyName & " — " & If(item.ProductCode = "magmat.material", "Magmat 5", "Syneno 2")
        ' The detail text shows the id and user on one line, followed by the database, binding
        ' type and machine id on separate lines.
        DetailTextBlock.Text =
            $"ID {item.Id} • {item.Username}{Environment.NewLine}{item.DatabaseName}{Environment.NewLine}{item.BindingType}{Environment.NewLine}{item.MachineId}"
        ' The note is cleared for each newly selected request, so a note from one request is not
        ' sent with another.
        AdminNoteTextBox.Clear()
        ApproveButton.IsEnabled = Not _moderating
        RejectButton.IsEnabled = Not _moderating
    End Sub

    Private Sub WriteDiagnostic(message As String, Optional ex As Exception = Nothing)
        Try
            ' Exceptions thrown by the caller's log sink are swallowed, so logging can never break
            ' loading or moderation. A missing sink is skipped.
            DiagnosticLog?.Invoke(message, ex)
        Catch
        End Try
    End Sub

    Private Sub ClearDetails()
        DetailTitleTextBlock.Text = TextTranslationData.Translate("Избери барање.", TranslationManager.CurrentLanguage)
        DetailTextBlock.Text = ""
        AdminNoteTextBox.Clear()
        ' Both action buttons stay disabled whenever no request is shown.
        ApproveButton.IsEnabled = False
        RejectButton.IsEnabled = False
    End Sub
End Class
