''' <summary>
''' Attached properties that give a plain Button an icon glyph (Kind) and an optional caption
''' (Content); IsCompact draws the icon smaller. The glyphs come from the Segoe MDL2 Assets font.
''' </summary>
Public NotInheritable Class IconButton

    ''' <summary>
    ''' All three properties share OnChanged, so a change to any of them rebuilds the whole content
    ''' from the current values of all three; the last change always leaves a complete icon and
    ''' caption.
    ''' </summary>
    Public Shared ReadOnly KindProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("Kind", GetType(String), GetType(IconButton), New PropertyMetadata(Nothing, AddressOf OnChanged))

    ''' <summary>
    ''' This attached Content is separate from ContentControl.Content, and OnChanged overwrites the
    ''' latter, so a caption set directly on the button is lost on the next change.
    ''' </summary>
    Public Shared ReadOnly ContentProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("Content", GetType(Object), GetType(IconButton), New PropertyMetadata(Nothing, AddressOf OnChanged))

    Public Shared ReadOnly IsCompactProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("IsCompact", GetType(Boolean), GetType(IconButton), New PropertyMetadata(False, AddressOf OnChanged))

    Public Shared Function GetKind(element As DependencyObject) As String
        Return CStr(element.GetValue(KindProperty))
    End Function

    Public Shared Sub SetKind(element As DependencyObject, value As String)
        element.SetValue(KindProperty, value)
    End Sub

    Public Shared Function GetContent(element As DependencyObject) As Object
        Return element.GetValue(ContentProperty)
    End Function

    Public Shared Sub SetContent(element As DependencyObject, value As Object)
        element.SetValue(ContentProperty, value)
    End Sub

    Public Shared Function GetIsCompact(element As DependencyObject) As Boolean
        Return CBool(element.GetValue(IsCompactProperty))
    End Function

    Public Shared Sub SetIsCompact(element As DependencyObject, value As Boolean)
        element.SetValue(IsCompactProperty, value)
    End Sub

    ''' <summary>
    ''' An unknown or missing kind gives an empty string, so the icon TextBlock is still added but
    ''' shows nothing.
    ''' </summary>
    Private Shared Function Glyph(kind As String) As String
        Select Case kind
            Case "Add" : Return ChrW(&HE710)
            Case "Delete" : Return ChrW(&HE74D)
            Case "History" : Return ChrW(&HE81C)
            Case "Export" : Return ChrW(&HEDE1)
            Case "Import" : Return ChrW(&HE8B5)
            Case Else : Return String.Empty
        End Select
    End Function

    ''' <summary>
    ''' Rebuilds the button's content from the three values: the glyph, then the caption when one
    ''' is set.
    ''' </summary>
    Private Shared Sub OnChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        ' Elements that are not ContentControls are ignored.
        Dim button = TryCast(d, ContentControl)
        If button Is Nothing Then Return

        Dim panel As New StackPanel With {.Orientation = Orientation.Horizontal}
        ' The icon is 14 points when compact and 18 otherwise.
        panel.Children.Add(New TextBlock With {
            .Text = Glyph(GetKind(button)),
            .FontFamily = New FontFamily("Segoe MDL2 Assets"),
            .FontSize = If(GetIsCompact(button), 14, 18),
            .VerticalAlignment = VerticalAlignment.Center
        })

        Dim caption = GetContent(button)
        ' Any caption object is shown as its ToString text, 6 units right of the icon; a missing
        ' caption leaves only the icon.
        If caption IsNot Nothing Then
            panel.Children.Add(New TextBlock With {
                .Text = caption.ToString(),
                .Margin = New Thickness(6, 0, 0, 0),
                .VerticalAlignment = VerticalAlignment.Center
            })
        End If

        ' Each call builds and assigns a new panel instead of updating the old one.
        button.Content = panel
    End Sub
End Class
