Imports System.Globalization

''' <summary>
''' Border brush of DateCardPicker. Values: UseAlmanacTheme, Validation.HasError, the plain colour,
''' the almanac colour, the accent brush and the error brush. An error gives the error brush, the
''' almanac theme its colour, anything else the plain colour.
''' </summary>
Public Class BoolToBrushConverter
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        Dim useAlmanacTheme = TypeOf values(0) Is Boolean AndAlso CBool(values(0))
        Dim hasError = TypeOf values(1) Is Boolean AndAlso CBool(values(1))
        If hasError Then Return ToBrush(values(5))
        Return ToBrush(If(useAlmanacTheme, values(3), values(2)))
    End Function

    Private Shared Function ToBrush(value As Object) As Brush
        Dim brush = TryCast(value, Brush)
        If brush IsNot Nothing Then Return brush
        If value Is Nothing Then Return Brushes.Transparent
        Return CType(New BrushConverter().ConvertFromString(value.ToString()), Brush)
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class

''' <summary>
''' Shows a price as "1.234,50 €" in the current culture; empty for no value.
''' </summary>
Public Class EuroConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value Is Nothing OrElse TypeOf value Is DBNull Then Return String.Empty
        Return System.Convert.ToDecimal(value, culture).ToString("N2", culture) & " €"
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class

''' <summary>
''' Shows a flag as Да or Не.
''' </summary>
Public Class BooleanTextConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return If(TypeOf value Is Boolean AndAlso CBool(value), "Да", "Не")
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return String.Equals(value?.ToString(), "Да", StringComparison.Ordinal)
    End Function
End Class

''' <summary>
''' Tax column of the archive: the amount (first value) as a decimal; the currency code beside it
''' only makes the column refresh when the currency changes.
''' </summary>
Public Class VATColumnDecimalConverter
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        Return ToDecimal(values(0))
    End Function

    Friend Shared Function ToDecimal(value As Object) As Decimal
        If value Is Nothing OrElse value Is DependencyProperty.UnsetValue OrElse TypeOf value Is DBNull Then Return 0D
        Dim result As Decimal
        If Decimal.TryParse(System.Convert.ToString(value, CultureInfo.InvariantCulture), NumberStyles.Number, CultureInfo.InvariantCulture, result) Then Return result
        Return 0D
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class

''' <summary>
''' Foreign-currency column of the archive: the incoming amount, or the outgoing one when there is
''' no incoming amount; zero when the window has no currency code.
''' </summary>
Public Class CurrencyAmountColumnConverter
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        If String.IsNullOrEmpty(TryCast(values(2), String)) Then Return 0D
        Dim amountIn = VATColumnDecimalConverter.ToDecimal(values(0))
        Return If(amountIn <> 0D, amountIn, VATColumnDecimalConverter.ToDecimal(values(1)))
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class

''' <summary>
''' Currency code trimmed and in upper case; Nothing stays Nothing.
''' </summary>
Public Class VATCodeConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return value?.ToString().Trim().ToUpperInvariant()
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return value
    End Function
End Class

''' <summary>
''' Date of a salary detail row as dd.MM.yyyy; text that is not such a date gives no date.
''' </summary>
Public Class DetailDateDisplayConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If TypeOf value Is Date Then Return CDate(value).ToString("dd.MM.yyyy", CultureInfo.InvariantCulture)
        Return String.Empty
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Dim parsed As Date
        If Date.TryParseExact(value?.ToString().Trim(), "dd.MM.yyyy", CultureInfo.InvariantCulture, DateTimeStyles.None, parsed) Then Return parsed
        Return Nothing
    End Function
End Class

''' <summary>
''' Shows and stores text in upper case.
''' </summary>
Public Class UpperCaseConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return value?.ToString().ToUpper(culture)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return value?.ToString().ToUpper(culture)
    End Function
End Class
