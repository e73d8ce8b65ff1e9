' Translates literal texts across a WPF visual tree in place, remembering each element's
' first-seen text. Because of that cache, switching languages repeatedly translates from the
' original rather than from an earlier translation. Apply walks the tree recursively, and
' ApplyObject rewrites TextBlock text, string content, string tooltips and DataGrid column headers
' through ToGoTextTranslation.
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Module WpfTextLocalizer
    ''' <summary>
    ''' Weak table: the cached originals do not keep elements alive and disappear with them.
    ''' </summary>
    Private ReadOnly Originals As New ConditionalWeakTable(Of DependencyObject, OriginalText)()

    Public Sub Apply(root As DependencyObject, language As LanguageX)
        If root Is Nothing Then Return

        ApplyObject(root, language)

        ' Only visual children are visited, so elements not yet in the visual tree are not
        ' translated.
        For i = 0 To VisualTreeHelper.GetChildrenCount(root) - 1
            Apply(VisualTreeHelper.GetChild(root, i), language)
        Next
    End Sub

    Private Sub ApplyObject(target As DependencyObject, language As LanguageX)
        Dim original = Originals.GetOrCreateValue(target)

        Dim textBlock = TryCast(target, TextBlock)
        ' Bound TextBlocks are left to their binding; only literal text is translated.
        If textBlock IsNot Nothing AndAlso textBlock.GetBindingExpression(TextBlock.TextProperty) Is Nothing Then
            If original.Text Is Nothing Then original.Text = textBlock.Text
            textBlock.Text = ToGoTextTranslation.Translate(original.Text, language)
        End If

        Dim contentControl = TryCast(target, ContentControl)
        If contentControl IsNot Nothing AndAlso TypeOf contentControl.Content Is String Then
            If original.Content Is Nothing Then original.Content = CStr(contentControl.Content)
            contentControl.Content = ToGoTextTranslation.Translate(original.Content, language)
        End If

        Dim frameworkElement = TryCast(target, FrameworkElement)
        If frameworkElement IsNot Nothing AndAlso TypeOf frameworkElement.ToolTip Is String Then
            If original.ToolTip Is Nothing Then original.ToolTip = CStr(frameworkElement.ToolTip)
            frameworkElement.ToolTip = ToGoTextTranslation.Translate(original.ToolTip, language)
        End If

        ' Columns are not part of the visual tree, so their string headers are handled here, each
        ' with its own cached original.
        Dim dataGrid = TryCast(target, DataGrid)
        If dataGrid IsNot Nothing Then
            For Each column In dataGrid.Columns
                If TypeOf column.Header Is String Then
                    Dim originalHeader = Originals.GetOrCreateValue(column)
                    If originalHeader.Content Is Nothing Then originalHeader.Content = CStr(column.Header)
                    column.Header = ToGoTextTranslation.Translate(originalHeader.Content, language)
                End If
            Next
        End If
    End Sub

    Private NotInheritable Class OriginalText
        Public Property Text As String
        Public Property Content As String
        Public Property ToolTip As String
    End Class
End Module
