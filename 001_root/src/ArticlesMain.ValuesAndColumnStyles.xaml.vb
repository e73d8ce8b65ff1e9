' Helpers for editing articles in a grid. They decide which property names act as on/off toggles,
' turn an edited value into the invariant-culture string written to the database, and write a
' value back onto an Article property by reflection, converting it to that property's type. The
' remaining functions build TextBlock styles for grid columns, and the numeric style adds a
' value-bound foreground and a selected-cell override to the plain text style. All members are
' Shared and keep no state of their own.
Imports System.Globalization
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media
Imports System.Windows.Shapes

Partial Public Class ArticlesMain
    Inherits UserControl

    ''' <summary>
    ''' Names are matched exactly and case-sensitively, and any name outside the seven listed gives
    ''' False.
    ''' </summary>
    Private Shared Function IsBooleanToggleProperty(propertyName As String) As Boolean
        Select Case propertyName
            Case "Is_Public", "Lot_Enabled", "Is_Service", "Is_Kitchen", "Is_Repro", "Is_Home_Made", "Is_Decimal_Quantity"
                Return True
            Case Else
                Return False
        End Select
    End Function

    Private Shared Function ConvertValueForDatabase(propertyName As String, value As Object) As String
        ' A null value maps to Nothing, not to an empty string.
        If value Is Nothing Then
            Return Nothing
        End If

        Select Case propertyName

            Case "Is_Public", "Is_Service", "Is_Kitchen", "Is_Repro", "Is_Home_Made", "Is_Decimal_Quantity"
                ' CBool accepts a Boolean or a convertible value, for example True gives "1".
                Return If(CBool(value), "1", "0")

            Case "Price_In", "Price_Out", "Tax_In", "Tax_Out"
                ' Invariant culture always uses a dot as the decimal separator, so 12.5 becomes
                ' "12.5" whatever the UI locale is.
                Return Convert.ToDecimal(value).ToString(CultureInfo.InvariantCulture)

            Case "Code"
                ' Convert.ToInt32 rounds fractional input to even, so 2.5 gives "2" and 3.5 gives
                ' "4".
                Return Convert.ToInt32(value).ToString(CultureInfo.InvariantCulture)

            Case "Group_ID"
                Return Convert.ToInt32(value).ToString(CultureInfo.InvariantCulture)

            Case Else
                Return Convert.ToString(value, CultureInfo.InvariantCulture)

        End Select
    End Function

    Private Shared Sub SetArticleProperty(item As Article, propertyName As String, value As Object)
        ' Only public instance properties are found, and an unknown or read-only name is ignored
        ' without error.
        Dim propInfo As PropertyInfo = GetType(Article).GetProperty(propertyName, BindingFlags.Public Or BindingFlags.Instance)
        If propInfo Is Nothing OrElse Not propInfo.CanWrite Then
            Return
        End If

        If value Is Nothing Then
            propInfo.SetValue(item, Nothing)
            Return
        End If

        ' For a Nullable(Of T) property the conversion targets T, so a Decimal? property is
        ' converted with ToDecimal.
        Dim targetType As Type = Nullable.GetUnderlyingType(propInfo.PropertyType)
        If targetType Is Nothing Then
            targetType = propInfo.PropertyType
        End If

        If targetType Is GetType(Integer) Then
            propInfo.SetValue(item, Convert.ToInt32(value))
        ElseIf targetType Is GetType(Decimal) Then
            propInfo.SetValue(item, Convert.ToDecimal(value))
        ElseIf targetType Is GetType(Boolean) Then
            propInfo.SetValue(item, Convert.ToBoolean(value))
        ElseIf targetType Is GetType(DateTime) OrElse targetType Is GetType(Date) Then
            propInfo.SetValue(item, Convert.ToDateTime(value))
        Else
            ' Other types, such as String, receive the value unchanged, so it must already be
            ' assignable to the property.
            propInfo.SetValue(item, value)
        End If
    End Sub

    Private Shared Function CreateTextColumnStyle(alignment As HorizontalAlignment, cellMargin As Thickness) As Style
        Dim columnStyle As New Style(GetType(TextBlock))
        ' Right maps to right-aligned text, while Left, Center and Stretch all give left-aligned
        ' text.
        columnStyle.Setters.Add(New Setter(TextBlock.TextAlignmentProperty,
                                           If(alignment = HorizontalAlignment.Right, TextAlignment.Right, TextAlignment.Left)))
        columnStyle.Setters.Add(New Setter(FrameworkElement.HorizontalAlignmentProperty, alignment))
        columnStyle.Setters.Add(New Setter(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Center))
        columnStyle.Setters.Add(New Setter(FrameworkElement.MarginProperty, cellMargin))
        Return columnStyle
    End Function

    Private Shared Function CreateNumericTextColumnStyle(bindingPath As String, cellMargin As Thickness) As Style
        Dim columnStyle As Style = CreateTextColumnStyle(HorizontalAlignment.Right, cellMargin)
        ' The foreground binds to the same property as the cell's value, and the converter turns
        ' that value into the brush.
        columnStyle.Setters.Add(New Setter(TextBlock.ForegroundProperty,
                                           New Binding(bindingPath) With {.Converter = _negativeNumberBrushConverter}))

        ' When the nearest DataGridCell ancestor is selected, this trigger overrides the
        ' value-bound foreground with a fixed brush, because style triggers take precedence over
        ' style setters.
        Dim selectedTrigger As New DataTrigger() With {
            .Binding = New Binding("IsSelected") With {
                .RelativeSource = New RelativeSource(RelativeSourceMode.FindAncestor, GetType(DataGridCell), 1)
            },
            .Value = True
        }
        selectedTrigger.Setters.Add(New Setter(TextBlock.ForegroundProperty,
                                               New SolidColorBrush(Color.FromRgb(8, 34, 53))))
        columnStyle.Triggers.Add(selectedTrigger)
        Return columnStyle
    End Function

    Private Shared Function CreateBooleanIndicatorStyle() As Style
        Dim indicatorStyle As New Style(GetType(Ellipse))
        Return indicatorStyle
    End Function

End Class
