Imports System.Globalization

''' <summary>
''' Template column that checks the edited text against CellValidationRules before the edit is
''' committed; a failing rule keeps the cell in edit mode.
''' </summary>
Public Class DataGridValidatingTemplateColumn
    Inherits DataGridTemplateColumn

    Public ReadOnly Property CellValidationRules As New List(Of ValidationRule)

    Protected Overrides Function CommitCellEdit(editingElement As FrameworkElement) As Boolean
        Dim box = FindTextBox(editingElement)
        If box IsNot Nothing Then
            For Each rule In CellValidationRules
                If Not rule.Validate(box.Text, CultureInfo.CurrentCulture).IsValid Then
                    Return False
                End If
            Next
        End If

        Return MyBase.CommitCellEdit(editingElement)
    End Function

    Private Shared Function FindTextBox(element As DependencyObject) As TextBox
        If element Is Nothing Then Return Nothing

        Dim box = TryCast(element, TextBox)
        If box IsNot Nothing Then Return box

        For i = 0 To VisualTreeHelper.GetChildrenCount(element) - 1
            box = FindTextBox(VisualTreeHelper.GetChild(element, i))
            If box IsNot Nothing Then Return box
        Next

        Return Nothing
    End Function
End Class

''' <summary>
''' Valid when the text has at least Min characters.
''' </summary>
Public Class StringLengthValidationRule
    Inherits ValidationRule

    Public Property Min As Integer

    Public Overrides Function Validate(value As Object, cultureInfo As CultureInfo) As ValidationResult
        Dim text = If(value?.ToString(), String.Empty)
        If text.Length < Min Then
            Return New ValidationResult(False, $"At least {Min} characters are required.")
        End If

        Return ValidationResult.ValidResult
    End Function
End Class
