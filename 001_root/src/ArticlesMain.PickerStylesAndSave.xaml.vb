' Builds the WPF look of an article picker dialog in code and parses and saves single edited
' article fields. CreatePickerButton and CreateTitleCloseButton get their control templates from
' the shared template builders. The style functions give the picker grid's header, cells, rows and
' cell text a matching colour scheme. For an edit, ParseTextValue first turns the typed text into
' the value type of the named Article property. SaveArticleValue then maps that property to a
' column through GetDatabaseColumnName and sends a one-column update through Get_Data.
Imports System.Globalization
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports MySql.Data.MySqlClient
Imports Newtonsoft.Json

Partial Public Class ArticlesMain
    Inherits UserControl

    ''' <summary>
    ''' The isPrimary flag picks the fill and text colours and the template's hover and pressed
    ''' colours together, so the two kinds of button stay distinct in every state. The 10-unit left
    ''' margin spaces buttons placed side by side, and each call makes new brushes and a new
    ''' template.
    ''' </summary>
    Private Shared Function CreatePickerButton(ByVal text As String, ByVal isPrimary As Boolean) As Button
        Return New Button() With {
            .Content = text,
            .Height = 38,
            .MinWidth = 110,
            .Margin = New Thickness(10, 0, 0, 0),
            .Padding = New Thickness(14, 0, 14, 0),
            .Background = If(isPrimary,
                New SolidColorBrush(Color.FromRgb(163, 247, 226)),
                New SolidColorBrush(Color.FromRgb(24, 50, 71))),
            .BorderBrush = New SolidColorBrush(Color.FromRgb(87, 230, 255)),
            .BorderThickness = New Thickness(1),
            .Foreground = If(isPrimary,
                New SolidColorBrush(Color.FromRgb(7, 38, 48)),
                New SolidColorBrush(Color.FromRgb(255, 255, 255))),
            .FontWeight = FontWeights.SemiBold,
            .Cursor = Cursors.Hand,
            .Template = CreateRoundedButtonTemplate(8,
                If(isPrimary, Color.FromRgb(143, 232, 212), Color.FromRgb(33, 67, 90)),
                If(isPrimary, Color.FromRgb(184, 255, 241), Color.FromRgb(87, 230, 255)))
        }
    End Function

    ''' <summary>
    ''' Focusable is False so clicking the close button does not take keyboard focus from the
    ''' control that has it. The square template gives it a red hover and a darker red pressed fill
    ''' over a transparent background.
    ''' </summary>
    Private Shared Function CreateTitleCloseButton() As Button
        Return New Button() With {
            .Content = "×",
            .Width = 54,
            .Height = 56,
            .Background = Brushes.Transparent,
            .BorderBrush = Brushes.Transparent,
            .Foreground = New SolidColorBrush(Color.FromRgb(217, 238, 245)),
            .BorderThickness = New Thickness(0),
            .FontSize = 24,
            .Cursor = Cursors.Hand,
            .Focusable = False,
            .Template = CreateSquareButtonTemplate(
                Color.FromRgb(138, 30, 36),
                Color.FromRgb(101, 21, 26))
        }
    End Function

    ''' <summary>
    ''' Builds a replacement TextBox template whose border takes Background, BorderBrush and
    ''' BorderThickness from the TextBox through template bindings, so callers still style it with
    ''' ordinary properties; only the corner radius is fixed when the template is built.
    ''' </summary>
    Private Shared Function CreateTextBoxTemplate(ByVal radius As Double) As ControlTemplate
        Dim borderFactory As New FrameworkElementFactory(GetType(Border))
        ' The name lets the trigger setters below reach this border through their TargetName
        ' argument.
        borderFactory.Name = "TextBoxBorder"
        borderFactory.SetValue(Border.BackgroundProperty, New TemplateBindingExtension(Control.BackgroundProperty))
        borderFactory.SetValue(Border.BorderBrushProperty, New TemplateBindingExtension(Control.BorderBrushProperty))
        borderFactory.SetValue(Border.BorderThicknessProperty, New TemplateBindingExtension(Control.BorderThicknessProperty))
        borderFactory.SetValue(Border.CornerRadiusProperty, New CornerRadius(radius))

        Dim scrollViewerFactory As New FrameworkElementFactory(GetType(ScrollViewer))
        ' A TextBox template needs an element named PART_ContentHost to host its editable text;
        ' renaming this element would leave the box with nothing to type into.
        scrollViewerFactory.Name = "PART_ContentHost"
        ' The TextBox's Padding becomes the host's margin, so padding insets the text inside the
        ' rounded border.
        scrollViewerFactory.SetValue(FrameworkElement.MarginProperty, New TemplateBindingExtension(Control.PaddingProperty))
        scrollViewerFactory.SetValue(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Center)
        borderFactory.AppendChild(scrollViewerFactory)

        Dim template As New ControlTemplate(GetType(TextBox)) With {
            .VisualTree = borderFactory
        }

        Dim hoverTrigger As New Trigger() With {
            .Property = UIElement.IsMouseOverProperty,
            .Value = True
        }
        hoverTrigger.Setters.Add(New Setter(Border.BorderBrushProperty, New SolidColorBrush(Color.FromRgb(87, 230, 255)), "TextBoxBorder"))
        template.Triggers.Add(hoverTrigger)

        ' Hover and focus set the same border colour, so focus adds only the darker background;
        ' because this trigger is added later, it wins for any property both triggers set.
        Dim focusTrigger As New Trigger() With {
            .Property = UIElement.IsKeyboardFocusedProperty,
            .Value = True
        }
        focusTrigger.Setters.Add(New Setter(Border.BorderBrushProperty, New SolidColorBrush(Color.FromRgb(87, 230, 255)), "TextBoxBorder"))
        focusTrigger.Setters.Add(New Setter(Border.BackgroundProperty, New SolidColorBrush(Color.FromRgb(22, 51, 73)), "TextBoxBorder"))
        template.Triggers.Add(focusTrigger)

        Return template
    End Function

    ''' <summary>
    ''' Hover and pressed each recolour both the background and the border. The pressed trigger is
    ''' added after the hover trigger, and a pressed button is also under the mouse, so the later
    ''' trigger's pressed colours take precedence while the button is held.
    ''' </summary>
    Private Shared Function CreateRoundedButtonTemplate(ByVal radius As Double, ByVal hoverColor As Color, ByVal pressedColor As Color) As ControlTemplate
        Dim borderFactory As New FrameworkElementFactory(GetType(Border))
        borderFactory.Name = "ButtonBorder"
        borderFactory.SetValue(Border.BackgroundProperty, New TemplateBindingExtension(Control.BackgroundProperty))
        borderFactory.SetValue(Border.BorderBrushProperty, New TemplateBindingExtension(Control.BorderBrushProperty))
        borderFactory.SetValue(Border.BorderThicknessProperty, New TemplateBindingExtension(Control.BorderThicknessProperty))
        borderFactory.SetValue(Border.CornerRadiusProperty, New CornerRadius(radius))

        ' The presenter centres the button's content inside the rounded border.
        Dim presenterFactory As New FrameworkElementFactory(GetType(ContentPresenter))
        presenterFactory.SetValue(FrameworkElement.HorizontalAlignmentProperty, HorizontalAlignment.Center)
        presenterFactory.SetValue(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Center)
        borderFactory.AppendChild(presenterFactory)

        Dim template As New ControlTemplate(GetType(Button)) With {
            .VisualTree = borderFactory
        }

        Dim hoverTrigger As New Trigger() With {
            .Property = UIElement.IsMouseOverProperty,
            .Value = True
        }
        hoverTrigger.Setters.Add(New Setter(Border.BackgroundProperty, New SolidColorBrush(hoverColor), "ButtonBorder"))
        hoverTrigger.Setters.Add(New Setter(Border.BorderBrushProperty, New SolidColorBrush(hoverColor), "ButtonBorder"))
        template.Triggers.Add(hoverTrigger)

        Dim pressedTrigger As New Trigger() With {
            .Property = ButtonBase.IsPressedProperty,
            .Value = True
        }
        pressedTrigger.Setters.Add(New Setter(Border.BackgroundProperty, New SolidColorBrush(pressedColor), "ButtonBorder"))
        pressedTrigger.Setters.Add(New Setter(Border.BorderBrushProperty, New SolidColorBrush(pressedColor), "ButtonBorder"))
        template.Triggers.Add(pressedTrigger)

        Return template
    End Function

    ''' <summary>
    ''' Unlike the rounded version, this template draws only the bound background with no corner
    ''' radius, border brush or border thickness, so hover and pressed change the fill alone.
    ''' </summary>
    Private Shared Function CreateSquareButtonTemplate(ByVal hoverColor As Color, ByVal pressedColor As Color) As ControlTemplate
        Dim borderFactory As New FrameworkElementFactory(GetType(Border))
        borderFactory.Name = "ButtonBorder"
        borderFactory.SetValue(Border.BackgroundProperty, New TemplateBindingExtension(Control.BackgroundProperty))

        Dim presenterFactory As New FrameworkElementFactory(GetType(ContentPresenter))
        presenterFactory.SetValue(FrameworkElement.HorizontalAlignmentProperty, HorizontalAlignment.Center)
        presenterFactory.SetValue(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Center)
        borderFactory.AppendChild(presenterFactory)

        Dim template As New ControlTemplate(GetType(Button)) With {
            .VisualTree = borderFactory
        }

        Dim hoverTrigger As New Trigger() With {
            .Property = UIElement.IsMouseOverProperty,
            .Value = True
        }
        hoverTrigger.Setters.Add(New Setter(Border.BackgroundProperty, New SolidColorBrush(hoverColor), "ButtonBorder"))
        template.Triggers.Add(hoverTrigger)

        Dim pressedTrigger As New Trigger() With {
            .Property = ButtonBase.IsPressedProperty,
            .Value = True
        }
        pressedTrigger.Setters.Add(New Setter(Border.BackgroundProperty, New SolidColorBrush(pressedColor), "ButtonBorder"))
        template.Triggers.Add(pressedTrigger)

        Return template
    End Function

    ''' <summary>
    ''' Column headers get a dark fill, light text, left-aligned and vertically centred content, and
    ''' 12 by 8 padding.
    ''' </summary>
    Private Shared Function CreatePickerHeaderStyle() As Style
        Dim headerStyle As New Style(GetType(DataGridColumnHeader))
        headerStyle.Setters.Add(New Setter(Control.BackgroundProperty, New SolidColorBrush(Color.FromRgb(22, 49, 66))))
        headerStyle.Setters.Add(New Setter(Control.ForegroundProperty, New SolidColorBrush(Color.FromRgb(166, 246, 220))))
        headerStyle.Setters.Add(New Setter(Control.BorderBrushProperty, New SolidColorBrush(Color.FromRgb(36, 80, 106))))
        headerStyle.Setters.Add(New Setter(Control.PaddingProperty, New Thickness(12, 8, 12, 8)))
        headerStyle.Setters.Add(New Setter(Control.FontWeightProperty, FontWeights.SemiBold))
        headerStyle.Setters.Add(New Setter(Control.HorizontalContentAlignmentProperty, HorizontalAlignment.Left))
        headerStyle.Setters.Add(New Setter(Control.VerticalContentAlignmentProperty, VerticalAlignment.Center))
        Return headerStyle
    End Function

    ''' <summary>
    ''' Cells stay transparent so the row style's background shows through them. FocusVisualStyle
    ''' set to Nothing removes the dashed focus rectangle on a clicked cell.
    ''' </summary>
    Private Shared Function CreatePickerCellStyle() As Style
        Dim cellStyle As New Style(GetType(DataGridCell))
        cellStyle.Setters.Add(New Setter(Control.BackgroundProperty, Brushes.Transparent))
        cellStyle.Setters.Add(New Setter(Control.ForegroundProperty, New SolidColorBrush(Color.FromRgb(234, 245, 255))))
        cellStyle.Setters.Add(New Setter(Control.BorderBrushProperty, Brushes.Transparent))
        cellStyle.Setters.Add(New Setter(Control.PaddingProperty, New Thickness(10, 0, 10, 0)))
        cellStyle.Setters.Add(New Setter(Control.HorizontalContentAlignmentProperty, HorizontalAlignment.Left))
        cellStyle.Setters.Add(New Setter(Control.VerticalContentAlignmentProperty, VerticalAlignment.Center))
        cellStyle.Setters.Add(New Setter(FrameworkElement.FocusVisualStyleProperty, Nothing))

        ' A selected cell uses the same colour as a selected row, so the whole selected row reads
        ' as one band instead of cells standing out from it.
        Dim selectedTrigger As New Trigger() With {
            .Property = DataGridCell.IsSelectedProperty,
            .Value = True
        }
        selectedTrigger.Setters.Add(New Setter(Control.BackgroundProperty, New SolidColorBrush(Color.FromRgb(33, 74, 98))))
        selectedTrigger.Setters.Add(New Setter(Control.ForegroundProperty, Brushes.White))
        cellStyle.Triggers.Add(selectedTrigger)
        Return cellStyle
    End Function

    ''' <summary>
    ''' Text in grid cells aligns left with a 2-unit margin, and long values are cut with an
    ''' ellipsis instead of wrapping, so row heights stay even.
    ''' </summary>
    Private Shared Function CreatePickerTextElementStyle() As Style
        Dim textStyle As New Style(GetType(TextBlock))
        textStyle.Setters.Add(New Setter(TextBlock.TextAlignmentProperty, TextAlignment.Left))
        textStyle.Setters.Add(New Setter(FrameworkElement.HorizontalAlignmentProperty, HorizontalAlignment.Left))
        textStyle.Setters.Add(New Setter(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Center))
        textStyle.Setters.Add(New Setter(FrameworkElement.MarginProperty, New Thickness(2, 0, 0, 0)))
        textStyle.Setters.Add(New Setter(TextBlock.TextTrimmingProperty, TextTrimming.CharacterEllipsis))
        Return textStyle
    End Function

    ''' <summary>
    ''' The hover trigger is added before the selected trigger, so a selected row under the mouse
    ''' keeps its selection colour rather than the hover colour.
    ''' </summary>
    Private Shared Function CreatePickerRowStyle() As Style
        Dim rowStyle As New Style(GetType(DataGridRow))
        rowStyle.Setters.Add(New Setter(Control.BackgroundProperty, New SolidColorBrush(Color.FromRgb(16, 35, 52))))
        rowStyle.Setters.Add(New Setter(Control.ForegroundProperty, New SolidColorBrush(Color.FromRgb(234, 245, 255))))

        Dim hoverTrigger As New Trigger() With {
            .Property = UIElement.IsMouseOverProperty,
            .Value = True
        }
        hoverTrigger.Setters.Add(New Setter(Control.BackgroundProperty, New SolidColorBrush(Color.FromRgb(25, 56, 76))))
        rowStyle.Triggers.Add(hoverTrigger)

        Dim selectedTrigger As New Trigger() With {
            .Property = DataGridRow.IsSelectedProperty,
            .Value = True
        }
        selectedTrigger.Setters.Add(New Setter(Control.BackgroundProperty, New SolidColorBrush(Color.FromRgb(33, 74, 98))))
        selectedTrigger.Setters.Add(New Setter(Control.ForegroundProperty, Brushes.White))
        rowStyle.Triggers.Add(selectedTrigger)
        Return rowStyle
    End Function

    ''' <summary>
    ''' Looks up the Article property by name through reflection, so the returned object matches
    ''' that property's type for the cases handled below; a name Article does not have throws an
    ''' exception naming the field.
    ''' </summary>
    Private Function ParseTextValue(ByVal propertyName As String, ByVal text As String) As Object
        Dim propInfo As PropertyInfo = GetType(Article).GetProperty(propertyName)
        If propInfo Is Nothing Then
            Throw New Exception($"Непознато поле: {propertyName}")
        End If

        ' GetUnderlyingType returns Nothing for a non-nullable type, so for Integer? the target
        ' becomes Integer and isNullable is True, while for Integer it stays Integer and
        ' isNullable is False.
        Dim targetType As Type = Nullable.GetUnderlyingType(propInfo.PropertyType)
        Dim isNullable As Boolean = targetType IsNot Nothing
        If targetType Is Nothing Then
            targetType = propInfo.PropertyType
        End If

        ' Blank or whitespace text means "no value" only for nullable properties and strings. For
        ' a plain Integer, Decimal, Date or Boolean it falls through to the parser and fails, so "
        ' " gives Nothing for Integer? but an exception for Integer.
        If String.IsNullOrWhiteSpace(text) Then
            If isNullable OrElse targetType Is GetType(String) Then
                Return Nothing
            End If
        End If

        ' Strings are saved trimmed, so " ABC " becomes "ABC".
        If targetType Is GetType(String) Then
            Return text.Trim()
        End If

        ' Parsing follows the current culture, so group and decimal separators match the user's
        ' regional settings rather than a fixed format.
        If targetType Is GetType(Integer) Then
            Return Integer.Parse(text.Trim(), CultureInfo.CurrentCulture)
        End If

        ' For example, "12,5" reads as 12.5 only under a culture whose decimal separator is a
        ' comma.
        If targetType Is GetType(Decimal) Then
            Return Decimal.Parse(text.Trim(), CultureInfo.CurrentCulture)
        End If

        ' Dates are also read in the current culture's format, so "03/04" can mean March or April
        ' depending on the user's settings.
        If targetType Is GetType(Date) OrElse targetType Is GetType(DateTime) Then
            Return DateTime.Parse(text.Trim(), CultureInfo.CurrentCulture)
        End If

        ' Boolean.Parse ignores culture and accepts only "True" or "False" in any letter case,
        ' trimmed; text such as "1" or "yes" throws.
        If targetType Is GetType(Boolean) Then
            Return Boolean.Parse(text.Trim())
        End If

        ' Any other property type gets the trimmed text as a String, not a value of the property's
        ' own type.
        Return text.Trim()
    End Function

    ''' <summary>
    ''' The column lookup runs first, so an unsupported property throws before any request is built
    ''' or sent. The update targets the one row whose ID matches targetArticle in the company's
    ''' articles table and changes only that column.
    ''' </summary>
    Private Sub SaveArticleValue(ByVal targetArticle As Article, ByVal propertyName As String, ByVal value As Object)
        Dim columnName As String = GetDatabaseColumnName(propertyName)

        ' The table name is the company prefix followed by "articles", so a prefix "x_" gives
        ' "x_articles"; the value is passed through ConvertValueForDatabase before it goes into
        ' the pair.
        Dim upd_dat As New Update_Data With {
            .Database = Company.Parent_Connection.Database,
            .Tables = New List(Of String) From {$"{Company.Prefix}articles"},
            .ID = targetArticle.ID,
            .Columns = New List(Of Insert_Pair) From {
                New Insert_Pair(columnName, ConvertValueForDatabase(propertyName, value))
            }
        }

        ' The request carries the user of the company's parent connection and is marked as an
        ' Update, with the update details attached.
        Dim insert_data_instance As New Data_In(Company.Parent_Connection.User, Operation_Type.Update) With {
            .Update_Data = upd_dat
        }

        ' The request goes to the server address of the same connection. A reply without Success
        ' becomes an exception carrying the server's message, so callers must catch it to keep the
        ' edit from failing silently.
        Dim fin_answ As Data_Out = Get_Data(insert_data_instance, Company.Parent_Connection.Server_Address)
        If Not fin_answ.Success Then
            Throw New Exception(fin_answ.Message)
        End If
    End Sub

    ''' <summary>
    ''' Acts as a whitelist that maps each savable Article property to its lowercase database
    ''' column, for example Price_Out to price_out. Only the sixteen names listed can be saved; ID
    ''' is not among them, so the row key cannot be changed through this path.
    ''' </summary>
    Private Shared Function GetDatabaseColumnName(ByVal propertyName As String) As String
        Select Case propertyName
            Case "Code"
                Return "code"
            Case "Supplier_Code"
                Return "supplier_code"
            Case "Name"
                Return "name"
            Case "Barcode"
                Return "barcode"
            Case "Unit"
                Return "unit"
            Case "Price_In"
                Return "price_in"
            Case "Price_Out"
                Return "price_out"
            Case "Tax_In"
                Return "tax_in"
            Case "Tax_Out"
                Return "tax_out"
            Case "Group_ID"
                Return "group_id"
            Case "Is_Home_Made"
                Return "is_home_made"
            Case "Is_Kitchen"
                Return "is_kitchen"
            Case "Is_Repro"
                Return "is_repro"
            Case "Is_Service"
                Return "is_service"
            Case "Is_Decimal_Quantity"
                Return "is_decimal_quantity"
            Case "Is_Public"
                Return "is_public"
            ' Any other name, including a real Article property missing from this list, throws
            ' with the property name in the message, so a newly editable field must be added here
            ' before it can be saved.
            Case Else
                Throw New Exception($"Полето '{propertyName}' не е поддржано за зачувување.")
        End Select
    End Function

End Class
