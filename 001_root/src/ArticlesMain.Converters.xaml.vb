' Provides two WPF value converters and declares two delegate types on the ArticlesMain partial
' class. NegativeNumberBrushConverter picks one of two brushes by whether the bound value reads as
' a negative number. ZeroAsEmptyConverter shows zero as blank text and parses edited text back
' into a Decimal. Both converters parse value.ToString() with NumberStyles.Any and the binding's
' culture, so any value whose text parses is handled, not only numeric types.
Imports System.Text
Imports System.Windows.Media.Animation

Partial Public Class ArticlesMain
    Inherits UserControl

    Public Delegate Sub HistoryRequestedEventHandler(company As Company, article As Article)
    Public Delegate Sub NewRequestedEventHandler(company As Company)

End Class

Public Class NegativeNumberBrushConverter
    Implements IValueConverter

    ''' <summary>
    ''' Shared, so every conversion returns one of the same two brush instances instead of
    ''' allocating a new brush per call.
    ''' </summary>
    Private Shared ReadOnly NormalBrush As New SolidColorBrush(Color.FromRgb(244, 247, 250))
    Private Shared ReadOnly NegativeBrush As New SolidColorBrush(Color.FromRgb(255, 145, 45))

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        If value Is Nothing Then
            Return NormalBrush
        End If

        Dim number As Decimal
        ' Text that fails to parse falls through to NormalBrush; for example "-3.50" under an
        ' invariant-style culture parses to -3.50, which is below zero, so NegativeBrush is
        ' returned.
        If Decimal.TryParse(value.ToString(), Globalization.NumberStyles.Any, culture, number) AndAlso number < 0D Then
            Return NegativeBrush
        End If

        Return NormalBrush
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' A brush cannot become a number, so a two-way binding never writes anything back to its
        ' source.
        Return Binding.DoNothing
    End Function
End Class

Public Class ZeroAsEmptyConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        If value Is Nothing Then Return String.Empty

        Dim number As Decimal
        If Decimal.TryParse(value.ToString(), Globalization.NumberStyles.Any, culture, number) Then
            ' Zero in any form, such as 0 or 0.00, displays as blank; with parameter "N2", 12.5
            ' displays as "12.50" in a culture that uses a dot decimal separator.
            If number = 0D Then Return String.Empty

            Dim formatText As String = TryCast(parameter, String)
            If Not String.IsNullOrWhiteSpace(formatText) Then
                Return number.ToString(formatText, culture)
            End If

            Return number.ToString(culture)
        End If

        ' Values whose text does not parse pass through unchanged.
        Return value
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Dim textValue As String = TryCast(value, String)
        ' Clearing the field sends Nothing to the source instead of zero.
        If String.IsNullOrWhiteSpace(textValue) Then Return Nothing

        Dim parsed As Decimal
        If Decimal.TryParse(textValue, Globalization.NumberStyles.Any, culture, parsed) Then
            Return parsed
        End If

        ' Unparseable text leaves the source value as it was.
        Return Binding.DoNothing
    End Function
End Class
