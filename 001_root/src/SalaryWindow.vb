' Builds and runs a modal, code-constructed picker that lets the user choose one salary code from
' a list and returns the chosen entry, or Nothing if none was confirmed. ShowSalaryCodePicker
' assembles the window and wires a text filter, a preselected row and three ways to confirm
' (double-click, Enter, the primary button). The shared helper functions below it each return a
' fresh Style or ResourceDictionary for that grid and its buttons. The dialog's result travels
' back through a local variable captured by the event lambdas, which is read only after ShowDialog
' returns.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Markup
Imports System.Windows.Media

Partial Public Class SalaryWindow
    Inherits Window

    ''' <summary>
    ''' Returns the entry whose row was selected when the user confirmed; it returns Nothing if the
    ''' user cancelled or closed the window without confirming, or if the list was empty. The
    ''' entries list is bound directly as ItemsSource, and the filter is attached to that list's
    ''' default collection view. Because WPF shares a list's default view among every binding to
    ''' that same instance, the filter stays on the list after the dialog closes.
    ''' </summary>
    Private Function ShowSalaryCodePicker(title As String,
                                          entries As List(Of SalaryCodeListEntry),
                                          currentCode As String) As SalaryCodeListEntry
        ' A borderless, transparent owned window is needed for the rounded shell below to show
        ' rounded corners. WPF only accepts AllowsTransparency when WindowStyle is None, so those
        ' two settings must stay together.
        Dim pickerWindow As New Window() With {
            .Title = title,
            .Owner = Me,
            .WindowStartupLocation = WindowStartupLocation.CenterOwner,
            .Width = 760,
            .Height = 520,
            .WindowStyle = WindowStyle.None,
            .AllowsTransparency = True,
            .Background = Brushes.Transparent,
            .Foreground = Brushes.White,
            .ResizeMode = ResizeMode.NoResize
        }

        ' The outer border draws the 1-pixel outline and the corner radius of 18. The inner border
        ' fills the same shape with the body colour.
        Dim shell As New Border() With {
            .Background = New SolidColorBrush(Color.FromRgb(10, 17, 23)),
            .BorderBrush = New SolidColorBrush(Color.FromRgb(58, 97, 122)),
            .BorderThickness = New Thickness(1),
            .CornerRadius = New CornerRadius(18),
            .Padding = New Thickness(0)
        }
        Dim content As New Border() With {
            .Background = New SolidColorBrush(Color.FromRgb(17, 26, 35)),
            .CornerRadius = New CornerRadius(18)
        }
        shell.Child = content

        ' Row layout: header (auto height), grid (takes all remaining height), action bar (auto
        ' height). Each child is placed by Grid.SetRow, not by the order it is added.
        Dim root As New Grid()
        root.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        root.RowDefinitions.Add(New RowDefinition() With {.Height = New GridLength(1, GridUnitType.Star)})
        root.RowDefinitions.Add(New RowDefinition() With {.Height = GridLength.Auto})
        content.Child = root

        ' The corner radius of 17 is one less than the shell's 18, so the header's top corners fit
        ' inside the shell's 1-pixel border without poking past its curve.
        Dim headerBorder As New Border() With {
            .Background = New SolidColorBrush(Color.FromRgb(11, 19, 26)),
            .BorderBrush = New SolidColorBrush(Color.FromRgb(52, 80, 100)),
            .BorderThickness = New Thickness(0, 0, 0, 2),
            .CornerRadius = New CornerRadius(17, 17, 0, 0),
            .Padding = New Thickness(24, 16, 24, 14)
        }
        Dim headerGrid As New Grid()
        headerGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
        headerGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = GridLength.Auto})
        ' Column 0 is star-sized, so the title takes whatever width the fixed 285-pixel search box
        ' in column 1 leaves.
        Dim titleTextBlock As New TextBlock() With {
            .Text = title,
            .FontSize = 20,
            .FontWeight = FontWeights.SemiBold,
            .Foreground = New SolidColorBrush(Color.FromRgb(214, 228, 238)),
            .VerticalAlignment = VerticalAlignment.Center
        }
        Grid.SetColumn(titleTextBlock, 0)
        headerGrid.Children.Add(titleTextBlock)

        ' The filter below reads this box's Text each time it evaluates a row, and TextChanged
        ' triggers the refresh. The box itself holds no filter state.
        Dim searchTextbox As New TitledTextbox() With {
            .Title = "Пребарај",
            .TitleWidth = New GridLength(95),
            .Width = 285,
            .Height = 42,
            .VerticalAlignment = VerticalAlignment.Center
        }
        Grid.SetColumn(searchTextbox, 1)
        headerGrid.Children.Add(searchTextbox)
        headerBorder.Child = headerGrid
        Grid.SetRow(headerBorder, 0)
        root.Children.Add(headerBorder)

        ' The footer mirrors the header: it has a top rule instead of a bottom one and rounds the
        ' bottom corners with the same 17 radius.
        Dim actionsBorder As New Border() With {
            .Background = New SolidColorBrush(Color.FromRgb(11, 19, 26)),
            .BorderBrush = New SolidColorBrush(Color.FromRgb(52, 80, 100)),
            .BorderThickness = New Thickness(0, 1, 0, 0),
            .CornerRadius = New CornerRadius(0, 0, 17, 17),
            .Padding = New Thickness(18, 14, 18, 14)
        }
        Dim actionsPanel As New StackPanel() With {
            .Orientation = Orientation.Horizontal,
            .HorizontalAlignment = HorizontalAlignment.Right
        }
        actionsBorder.Child = actionsPanel
        Grid.SetRow(actionsBorder, 2)
        root.Children.Add(actionsBorder)

        ' The grid is read-only, single full-row selection, so SelectedItem is always one whole
        ' entry or Nothing. Every confirm path below depends on that.
        Dim salaryCodeDataGrid As New DataGrid() With {
            .ItemsSource = entries,
            .AutoGenerateColumns = False,
            .IsReadOnly = True,
            .SelectionMode = DataGridSelectionMode.[Single],
            .SelectionUnit = DataGridSelectionUnit.FullRow,
            .Background = New SolidColorBrush(Color.FromRgb(15, 34, 51)),
            .Foreground = Brushes.White,
            .RowBackground = New SolidColorBrush(Color.FromRgb(16, 33, 49)),
            .AlternatingRowBackground = New SolidColorBrush(Color.FromRgb(19, 39, 59)),
            .BorderBrush = New SolidColorBrush(Color.FromRgb(37, 77, 104)),
            .BorderThickness = New Thickness(0),
            .GridLinesVisibility = DataGridGridLinesVisibility.Horizontal,
            .HorizontalGridLinesBrush = New SolidColorBrush(Color.FromRgb(23, 56, 75)),
            .ColumnHeaderHeight = 34,
            .RowHeight = 30,
            .HeadersVisibility = DataGridHeadersVisibility.Column,
            .RowHeaderWidth = 0,
            .Margin = New Thickness(0)
        }
        ' The merged scroll resources are implicit styles. Scoping them to this grid's Resources
        ' means only the ScrollViewer and ScrollBars inside the grid are restyled.
        salaryCodeDataGrid.Resources.MergedDictionaries.Add(CreatePickerScrollResources())
        salaryCodeDataGrid.ColumnHeaderStyle = CreatePickerColumnHeaderStyle()
        salaryCodeDataGrid.CellStyle = CreatePickerCellStyle()
        salaryCodeDataGrid.RowStyle = CreatePickerRowStyle()
        ' One TextBlock style instance is shared by both columns. The code column is fixed at 90
        ' pixels and the description column takes the rest of the width.
        Dim cellTextBlockStyle As Style = CreatePickerTextBlockStyle()
        ' Bindings use NameOf, so renaming Code or Description on SalaryCodeListEntry fails at
        ' compile time instead of silently leaving the column empty.
        salaryCodeDataGrid.Columns.Add(New DataGridTextColumn() With {
            .Header = "Шифра",
            .Binding = New Binding(NameOf(SalaryCodeListEntry.Code)),
            .Width = 90,
            .ElementStyle = cellTextBlockStyle
        })
        salaryCodeDataGrid.Columns.Add(New DataGridTextColumn() With {
            .Header = "Опис",
            .Binding = New Binding(NameOf(SalaryCodeListEntry.Description)),
            .Width = New DataGridLength(1, DataGridLengthUnitType.Star),
            .ElementStyle = cellTextBlockStyle
        })
        Grid.SetRow(salaryCodeDataGrid, 1)
        root.Children.Add(salaryCodeDataGrid)

        Dim collectionView As ICollectionView = CollectionViewSource.GetDefaultView(salaryCodeDataGrid.ItemsSource)
        ' A row passes if the trimmed search text is a case-insensitive substring of either its
        ' Code or its Description. For example, typing " 10 " trims to "10" and keeps code "105"
        ' as well as any description containing "10". Empty or whitespace-only text keeps every
        ' row, a null Text counts as empty, and a null Code or Description simply cannot match on
        ' that field.
        collectionView.Filter = Function(o)
                                    Dim item As SalaryCodeListEntry = TryCast(o, SalaryCodeListEntry)
                                    ' Items that are not SalaryCodeListEntry are always shown, not
                                    ' hidden.
                                    If item Is Nothing Then Return True
                                    Dim searchText As String = If(searchTextbox.Text, String.Empty).Trim()
                                    If String.IsNullOrWhiteSpace(searchText) Then Return True
                                    Return (item.Code IsNot Nothing AndAlso item.Code.IndexOf(searchText, StringComparison.OrdinalIgnoreCase) >= 0) OrElse
                                           (item.Description IsNot Nothing AndAlso item.Description.IndexOf(searchText, StringComparison.OrdinalIgnoreCase) >= 0)
                                End Function
        ' The filter delegate does not rerun by itself, so the view is refreshed on every text
        ' change to re-evaluate all rows against the new text.
        AddHandler searchTextbox.TextChanged, Sub() collectionView.Refresh()

        ' Preselection matches currentCode case-insensitively against Code and takes the first
        ' match if several entries share it. The row is scrolled into view so a match far down the
        ' list is visible when the dialog opens.
        If Not String.IsNullOrWhiteSpace(currentCode) Then
            Dim selectedEntry As SalaryCodeListEntry = entries.FirstOrDefault(Function(entry) String.Equals(entry.Code, currentCode, StringComparison.OrdinalIgnoreCase))
            If selectedEntry IsNot Nothing Then
                salaryCodeDataGrid.SelectedItem = selectedEntry
                salaryCodeDataGrid.ScrollIntoView(selectedEntry)
            End If
        End If
        ' Falls back to the first row when currentCode is blank or matches nothing, so Enter or
        ' the pick button works immediately. With an empty list nothing is selected, and every
        ' confirm path then does nothing.
        If salaryCodeDataGrid.SelectedItem Is Nothing AndAlso entries.Count > 0 Then
            salaryCodeDataGrid.SelectedIndex = 0
        End If

        ' This local is the dialog's only output. Each confirm handler writes it just before
        ' closing, and the cancel path never writes it, so it stays Nothing.
        Dim selectedResult As SalaryCodeListEntry = Nothing
        ' Setting DialogResult to True makes ShowDialog return True. The caller here ignores that
        ' value and relies on selectedResult instead.
        Dim closePickerAndReturn As Action = Sub()
                                                 pickerWindow.DialogResult = True
                                                 pickerWindow.Close()
                                             End Sub
        AddHandler salaryCodeDataGrid.MouseDoubleClick, Sub(s, mouseEvent)
                                                            ' Only a double-click on a data row confirms; headers, scroll bars
                                                            ' and empty space are ignored.
                                                            Dim clickedElement As DependencyObject = TryCast(mouseEvent.OriginalSource, DependencyObject)
                                                            ' ContainerFromElement walks up from the clicked
                                                            ' visual to the grid item container that holds it.
                                                            ' Anything that does not resolve to a DataGridRow
                                                            ' (column headers, the scroll bar, the blank area
                                                            ' below the last row) yields no row and is ignored.
                                                            If clickedElement Is Nothing OrElse Not TypeOf ItemsControl.ContainerFromElement(salaryCodeDataGrid, clickedElement) Is DataGridRow Then Return
                                                            selectedResult = TryCast(salaryCodeDataGrid.SelectedItem, SalaryCodeListEntry)
                                                            If selectedResult IsNot Nothing Then
                                                                closePickerAndReturn()
                                                            End If
                                                        End Sub
        ' PreviewKeyDown runs before the DataGrid's own key handling. Marking Enter as handled
        ' stops the grid from moving the selection down a row first, so the row the user saw
        ' highlighted is the one returned. If nothing is selected, the key is left unhandled and
        ' the grid processes it normally.
        AddHandler salaryCodeDataGrid.PreviewKeyDown, Sub(s, keyEvent)
                                                   If keyEvent.Key = Input.Key.Enter OrElse keyEvent.Key = Input.Key.Return Then
                                                       selectedResult = TryCast(salaryCodeDataGrid.SelectedItem, SalaryCodeListEntry)
                                                       If selectedResult IsNot Nothing Then
                                                           keyEvent.Handled = True
                                                           closePickerAndReturn()
                                                       End If
                                                   End If
                                               End Sub

        Dim pickButton As New Button() With {
            .Content = "Избери",
            .Width = 100,
            .Height = 35,
            .Margin = New Thickness(0, 0, 12, 0)
        }
        ' True selects the primary colour scheme, and cancelButton below uses False.
        ApplyPickerButtonStyle(pickButton, True)
        ' Reads the current selection at click time rather than caching it, so a row chosen after
        ' filtering is the one returned. With no selection the click does nothing and the dialog
        ' stays open.
        AddHandler pickButton.Click, Sub()
                                         selectedResult = TryCast(salaryCodeDataGrid.SelectedItem, SalaryCodeListEntry)
                                         If selectedResult IsNot Nothing Then
                                             closePickerAndReturn()
                                         End If
                                     End Sub
        actionsPanel.Children.Add(pickButton)
        Dim cancelButton As New Button() With {
            .Content = "Откажи",
            .Width = 100,
            .Height = 35
        }
        ApplyPickerButtonStyle(cancelButton, False)
        ' Cancelling leaves selectedResult as Nothing, even if the user had selected a row.
        AddHandler cancelButton.Click, Sub()
                                           pickerWindow.DialogResult = False
                                           pickerWindow.Close()
                                       End Sub
        actionsPanel.Children.Add(cancelButton)

        pickerWindow.Content = shell
        ' Blocks until one of the handlers closes the window. Only then is selectedResult read,
        ' after all handler writes have happened.
        pickerWindow.ShowDialog()
        Return selectedResult
    End Function

    ''' <summary>
    ''' Returns a new header style each call, so each picker gets its own Style instance. The header
    ''' background matches the row hover colour in CreatePickerRowStyle.
    ''' </summary>
    Private Shared Function CreatePickerColumnHeaderStyle() As Style
        Dim style As New Style(GetType(Primitives.DataGridColumnHeader))
        style.Setters.Add(New Setter(Control.BackgroundProperty, New SolidColorBrush(Color.FromRgb(23, 49, 73))))
        style.Setters.Add(New Setter(Control.ForegroundProperty, New SolidColorBrush(Color.FromRgb(214, 228, 238))))
        style.Setters.Add(New Setter(Control.BorderBrushProperty, New SolidColorBrush(Color.FromRgb(36, 77, 104))))
        style.Setters.Add(New Setter(Control.BorderThicknessProperty, New Thickness(0, 0, 0, 1)))
        style.Setters.Add(New Setter(Control.PaddingProperty, New Thickness(10, 8, 10, 8)))
        style.Setters.Add(New Setter(Control.FontSizeProperty, 12.0))
        style.Setters.Add(New Setter(Control.FontWeightProperty, FontWeights.SemiBold))
        style.Setters.Add(New Setter(Control.HorizontalContentAlignmentProperty, HorizontalAlignment.Left))
        style.Setters.Add(New Setter(Control.VerticalContentAlignmentProperty, VerticalAlignment.Center))
        Return style
    End Function

    ''' <summary>
    ''' Stretch plus vertical centring lets the cell text sit mid-row within the fixed 30-pixel
    ''' RowHeight, with 2 pixels of side padding.
    ''' </summary>
    Private Shared Function CreatePickerTextBlockStyle() As Style
        Dim style As New Style(GetType(TextBlock))
        style.Setters.Add(New Setter(TextBlock.PaddingProperty, New Thickness(2, 0, 2, 0)))
        style.Setters.Add(New Setter(TextBlock.TextAlignmentProperty, TextAlignment.Left))
        style.Setters.Add(New Setter(FrameworkElement.HorizontalAlignmentProperty, HorizontalAlignment.Stretch))
        style.Setters.Add(New Setter(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Center))
        Return style
    End Function

    ''' <summary>
    ''' Cells are transparent by default so the row background, including the alternating shade,
    ''' shows through. Only the IsSelected trigger paints the cell, giving selected rows a light
    ''' background with dark text.
    ''' </summary>
    Private Shared Function CreatePickerCellStyle() As Style
        Dim style As New Style(GetType(DataGridCell))
        style.Setters.Add(New Setter(Control.BackgroundProperty, Brushes.Transparent))
        style.Setters.Add(New Setter(Control.ForegroundProperty, Brushes.White))
        style.Setters.Add(New Setter(Control.BorderThicknessProperty, New Thickness(0)))
        style.Setters.Add(New Setter(Control.PaddingProperty, New Thickness(0)))
        style.Setters.Add(New Setter(Control.HorizontalContentAlignmentProperty, HorizontalAlignment.Left))
        style.Setters.Add(New Setter(Control.VerticalContentAlignmentProperty, VerticalAlignment.Center))

        Dim selectedTrigger As New Trigger() With {
            .Property = DataGridCell.IsSelectedProperty,
            .Value = True
        }
        selectedTrigger.Setters.Add(New Setter(Control.BackgroundProperty, New SolidColorBrush(Color.FromRgb(184, 230, 255))))
        selectedTrigger.Setters.Add(New Setter(Control.ForegroundProperty, New SolidColorBrush(Color.FromRgb(8, 34, 53))))
        style.Triggers.Add(selectedTrigger)
        Return style
    End Function

    ''' <summary>
    ''' The border is 1 pixel on the bottom edge only, giving each row its own underline. The hover
    ''' trigger changes only the background, and while a row is selected the selected cell colour
    ''' from the cell style is drawn over it.
    ''' </summary>
    Private Shared Function CreatePickerRowStyle() As Style
        Dim style As New Style(GetType(DataGridRow))
        style.Setters.Add(New Setter(Control.BackgroundProperty, New SolidColorBrush(Color.FromRgb(16, 33, 49))))
        style.Setters.Add(New Setter(Control.ForegroundProperty, Brushes.White))
        style.Setters.Add(New Setter(Control.BorderBrushProperty, New SolidColorBrush(Color.FromRgb(23, 56, 75))))
        style.Setters.Add(New Setter(Control.BorderThicknessProperty, New Thickness(0, 0, 0, 1)))

        Dim hoverTrigger As New Trigger() With {
            .Property = UIElement.IsMouseOverProperty,
            .Value = True
        }
        hoverTrigger.Setters.Add(New Setter(Control.BackgroundProperty, New SolidColorBrush(Color.FromRgb(23, 49, 73))))
        style.Triggers.Add(hoverTrigger)
        Return style
    End Function

    ''' <summary>
    ''' Parses the XAML text on every call, so each picker gets its own dictionary instance. The
    ''' thumb style is keyed and referenced through StaticResource, so it must stay defined above
    ''' the ScrollBar style in the markup, or the lookup fails at parse time. The ScrollViewer
    ''' template overlays both scroll bars on the content in one grid cell, so they float over the
    ''' rows instead of taking their own column. Its PART_ names are what ScrollViewer looks for to
    ''' connect scrolling. The vertical track is direction-reversed so that its minimum sits at the
    ''' top. The transparent repeat buttons still page on click.
    ''' </summary>
    Private Shared Function CreatePickerScrollResources() As ResourceDictionary
        Return CType(XamlReader.Parse("<ResourceDictionary xmlns=""http://schemas.microsoft.com/winfx/2006/xaml/presentation"" xmlns:x=""http://schemas.microsoft.com/winfx/2006/xaml"">
    <Style x:Key=""PickerScrollThumbStyle"" TargetType=""Thumb"">
        <Setter Property=""Background"" Value=""#25586F""/>
        <Setter Property=""BorderBrush"" Value=""#3AAFD0""/>
        <Setter Property=""BorderThickness"" Value=""1""/>
        <Setter Property=""Template"">
            <Setter.Value>
                <ControlTemplate TargetType=""Thumb"">
                    <Border x:Name=""ThumbBorder"" Background=""{TemplateBinding Background}"" BorderBrush=""{TemplateBinding BorderBrush}"" BorderThickness=""{TemplateBinding BorderThickness}"" CornerRadius=""6"" Opacity=""0.82""/>
                    <ControlTemplate.Triggers>
                        <Trigger Property=""IsMouseOver"" Value=""True"">
                            <Setter TargetName=""ThumbBorder"" Property=""Background"" Value=""#57E6FF""/>
                            <Setter TargetName=""ThumbBorder"" Property=""BorderBrush"" Value=""#A5F3FF""/>
                            <Setter TargetName=""ThumbBorder"" Property=""Opacity"" Value=""1""/>
                        </Trigger>
                        <Trigger Property=""IsDragging"" Value=""True"">
                            <Setter TargetName=""ThumbBorder"" Property=""Background"" Value=""#7AEFFF""/>
                            <Setter TargetName=""ThumbBorder"" Property=""BorderBrush"" Value=""#D2FBFF""/>
                            <Setter TargetName=""ThumbBorder"" Property=""Opacity"" Value=""1""/>
                        </Trigger>
                    </ControlTemplate.Triggers>
                </ControlTemplate>
            </Setter.Value>
        </Setter>
    </Style>
    <Style TargetType=""ScrollBar"">
        <Setter Property=""Width"" Value=""10""/>
        <Setter Property=""Background"" Value=""Transparent""/>
        <Setter Property=""Template"">
            <Setter.Value>
                <ControlTemplate TargetType=""ScrollBar"">
                    <Grid Background=""Transparent"" Width=""{TemplateBinding Width}"">
                        <Border Margin=""2,0,2,0"" Background=""#0A1823"" BorderBrush=""#17394A"" BorderThickness=""1"" CornerRadius=""5"" Opacity=""0.72""/>
                        <Track x:Name=""PART_Track"" Margin=""2"" IsDirectionReversed=""True"">
                            <Track.DecreaseRepeatButton>
                                <RepeatButton Command=""ScrollBar.PageUpCommand"" Opacity=""0"" Focusable=""False""/>
                            </Track.DecreaseRepeatButton>
                            <Track.Thumb>
                                <Thumb Style=""{StaticResource PickerScrollThumbStyle}""/>
                            </Track.Thumb>
                            <Track.IncreaseRepeatButton>
                                <RepeatButton Command=""ScrollBar.PageDownCommand"" Opacity=""0"" Focusable=""False""/>
                            </Track.IncreaseRepeatButton>
                        </Track>
                    </Grid>
                </ControlTemplate>
            </Setter.Value>
        </Setter>
        <Style.Triggers>
            <Trigger Property=""Orientation"" Value=""Horizontal"">
                <Setter Property=""Height"" Value=""10""/>
                <Setter Property=""Width"" Value=""Auto""/>
                <Setter Property=""Template"">
                    <Setter.Value>
                        <ControlTemplate TargetType=""ScrollBar"">
                            <Grid Background=""Transparent"" Height=""{TemplateBinding Height}"">
                                <Border Margin=""0,2,0,2"" Background=""#0A1823"" BorderBrush=""#17394A"" BorderThickness=""1"" CornerRadius=""5"" Opacity=""0.72""/>
                                <Track x:Name=""PART_Track"" Margin=""2"">
                                    <Track.DecreaseRepeatButton>
                                        <RepeatButton Command=""ScrollBar.PageLeftCommand"" Opacity=""0"" Focusable=""False""/>
                                    </Track.DecreaseRepeatButton>
                                    <Track.Thumb>
                                        <Thumb Style=""{StaticResource PickerScrollThumbStyle}""/>
                                    </Track.Thumb>
                                    <Track.IncreaseRepeatButton>
                                        <RepeatButton Command=""ScrollBar.PageRightCommand"" Opacity=""0"" Focusable=""False""/>
                                    </Track.IncreaseRepeatButton>
                                </Track>
                            </Grid>
                        </ControlTemplate>
                    </Setter.Value>
                </Setter>
            </Trigger>
        </Style.Triggers>
    </Style>
    <Style TargetType=""ScrollViewer"">
        <Setter Property=""Template"">
            <Setter.Value>
                <ControlTemplate TargetType=""ScrollViewer"">
                    <Grid Background=""{TemplateBinding Background}"">
                        <ScrollContentPresenter x:Name=""PART_ScrollContentPresenter""
                                                Margin=""{TemplateBinding Padding}""
                                                CanContentScroll=""{TemplateBinding CanContentScroll}""
                                                CanHorizontallyScroll=""False""
                                                CanVerticallyScroll=""False""/>
                        <ScrollBar x:Name=""PART_VerticalScrollBar""
                                   HorizontalAlignment=""Right""
                                   Maximum=""{TemplateBinding ScrollableHeight}""
                                   ViewportSize=""{TemplateBinding ViewportHeight}""
                                   Value=""{Binding VerticalOffset, RelativeSource={RelativeSource TemplatedParent}, Mode=OneWay}""
                                   Visibility=""{TemplateBinding ComputedVerticalScrollBarVisibility}""
                                   Style=""{StaticResource {x:Type ScrollBar}}""/>
                        <ScrollBar x:Name=""PART_HorizontalScrollBar""
                                   VerticalAlignment=""Bottom""
                                   Orientation=""Horizontal""
                                   Maximum=""{TemplateBinding ScrollableWidth}""
                                   ViewportSize=""{TemplateBinding ViewportWidth}""
                                   Value=""{Binding HorizontalOffset, RelativeSource={RelativeSource TemplatedParent}, Mode=OneWay}""
                                   Visibility=""{TemplateBinding ComputedHorizontalScrollBarVisibility}""
                                   Style=""{StaticResource {x:Type ScrollBar}}""/>
                    </Grid>
                </ControlTemplate>
            </Setter.Value>
        </Setter>
    </Style>
</ResourceDictionary>"), ResourceDictionary)
    End Function

    ''' <summary>
    ''' The brushes and font settings are assigned as local values, which in WPF rank above any
    ''' setter for the same property in the Style assigned at the end. For example, this Background
    ''' stays in effect whatever CreatePickerButtonStyle sets for Background.
    ''' </summary>
    Private Shared Sub ApplyPickerButtonStyle(button As Button, isPrimary As Boolean)
        button.FontSize = 14
        button.FontWeight = FontWeights.SemiBold
        button.Cursor = Cursors.Hand
        button.BorderThickness = New Thickness(1)
        ' The primary button uses the light fill with dark text, and the secondary button uses the
        ' dark red fill with light text and a lighter red border.
        If isPrimary Then
            button.Background = New SolidColorBrush(Color.FromRgb(123, 227, 190))
            button.BorderBrush = New SolidColorBrush(Color.FromRgb(123, 227, 190))
            button.Foreground = New SolidColorBrush(Color.FromRgb(10, 23, 32))
        Else
            button.Background = New SolidColorBrush(Color.FromRgb(86, 34, 38))
            button.BorderBrush = New SolidColorBrush(Color.FromRgb(132, 57, 63))
            button.Foreground = New SolidColorBrush(Color.FromRgb(255, 235, 235))
        End If
        button.Style = CreatePickerButtonStyle(isPrimary)
    End Sub

End Class
