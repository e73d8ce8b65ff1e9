Partial Public Class SalaryWindow

    ''' <summary>
    ''' The municipality code list the salary rows are checked against.
    ''' </summary>
    Private ReadOnly _municipalitiesFromDb As List(Of SalaryCodeListEntry) = SalaryCodeLists.Opstini

    ''' <summary>
    ''' The employee's last stored row of the given month, or a default row built from the
    ''' employee when that month has none. The caller restamps it to the target month. It runs off
    ''' the UI thread, so the window's lists come in as arguments.
    ''' </summary>
    Private Function BuildBlankSalaryDetailForMonth(company As SalaryCompanyRow, employee As Emploeyee_Result, monthDate As Date, municipalities As List(Of SalaryCodeListEntry)) As SalaryDetailRow
        Return If(ReadLastEmployeeDetail(company, employee, monthDate.Year, monthDate.Month),
                  CreateDefaultSalaryDetail(employee, monthDate.Month, monthDate.Year))
    End Function

    ''' <summary>
    ''' Commits the edited row, then stores the editor's text in the employee's field.
    ''' </summary>
    Private Sub HandleEmployeeCellEditEnded(employee As Emploeyee_Result, field As String, editor As TextBox)
        IsCommittingEdit = True
        Try
            EmployeesGrid.CommitEdit(DataGridEditingUnit.Row, True)
        Finally
            IsCommittingEdit = False
        End Try

        If UpdateEmployeeField(employee, field, editor.Text) Then
            EmployeesGrid.Items.Refresh()
        End If
    End Sub

End Class
