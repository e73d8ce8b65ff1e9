' Lets the user change an article's barcode in a modal dialog, pick an article group from a
' searchable modal list, and fill in group names on the loaded articles. EditArticleBarcode opens
' ShowArticleBarcodeDialog, which builds its window in code and returns either the trimmed text or
' Nothing on cancel. F3 fills the box from GenerateSystemBarcode, and IsClosedEanBarcode with
' CloseEan13 checks that value's EAN check digit. ShowArticleGroupPicker and
' ApplyArticleGroupNames both take groups from LoadArticleGroups, except that
' ApplyArticleGroupNames reuses the company's cached list on a loopback connection. Each dialog is
' created fresh on every call, owned by the window hosting this control, and passes its result
' back through local variables that its event lambdas set before closing.
Imports System.Globalization
Imports Newtonsoft.Json
Imports TranslateX
Imports System.Data
Imports System.Windows.Interop
Imports System.Text.RegularExpressions
Imports System.Timers
Imports MimeKit
Imports MailKit.Net.Smtp
Imports MailKit.Security
Imports System.IO.Enumeration
Imports System.Net.Http
Imports System.Security
Imports System.Security.Cryptography
Imports System.Security.Policy
Imports System.Windows.Controls.Primitives
Imports System.Windows.Threading
Imports Microsoft.Win32

Partial Public Class ArticlesMain
    Inherits UserControl

    ''' <summary>
    ''' Runs one barcode edit end to end: show the dialog, persist through the article, then refresh
    ''' the grid and summary. Any exception from persisting is shown as a warning, and the articles
    ''' are reloaded.
    ''' </summary>
    Private Sub EditArticleBarcode(article As Article)

        ' Without an article or a company there is nothing to edit or to attach, so the method
        ' quietly does nothing.
        If article Is Nothing OrElse Company Is Nothing Then
            Return
        End If

        Try
            ' Nothing means the dialog was cancelled. An empty string is a real result and still
            ' goes on to be saved.
            Dim newBarcode = ShowArticleBarcodeDialog(article)
            If newBarcode Is Nothing Then
                Return
            End If

            ' XX is filled from this control's Company only when it is unset, and this happens
            ' before UpdateBarcode runs.
            If article.XX Is Nothing Then
                article.XX = Company
            End If

            ' UpdateBarcode comes first, so Barcode is assigned only if that call returns without
            ' throwing. Otherwise the catch block takes over with Barcode unchanged.
            article.UpdateBarcode(newBarcode)
            article.Barcode = newBarcode

            ' Items.Refresh re-reads every row so the edited barcode shows. The summary is rebuilt
            ' from the current ItemsSource, which the TryCast turns into Nothing if it is not an
            ' IEnumerable(Of Article).
            ArticlesDataGrid.Items.Refresh()
            UpdateSummary(TryCast(ArticlesDataGrid.ItemsSource, IEnumerable(Of Article)))
        Catch ex As Exception
            MessageBox.Show(ex.Message, Tr("Грешка при зачувување"), MessageBoxButton.OK, MessageBoxImage.Warning)
            ReloadArticles()
        End Try

    End Sub

    ''' <summary>
    ''' Builds and shows a borderless modal barcode editor. It returns the trimmed text when saved
    ''' and Nothing when cancelled or closed any other way. Enter saves, Escape cancels and F3
    ''' inserts a system barcode.
    ''' </summary>
    Private Function ShowArticleBarcodeDialog(article As Article) As String

        Dim selectedBarcode As String = Nothing
        ' The dialog is declared before the lambdas that close it, so they capture this variable.
        ' It is assigned further down, before ShowDialog makes any of them reachable.
        Dim dialog As Window = Nothing

        Dim barcodeTextBox = New TextBox With {
            .Text = If(article.Barcode, String.Empty),
            .Height = 38,
            .FontSize = 16,
            .Foreground = Brushes.White,
            .Background = New SolidColorBrush(Color.FromRgb(8, 18, 28)),
            .BorderBrush = New SolidColorBrush(Color.FromRgb(52, 119, 150)),
            .BorderThickness = New Thickness(1),
            .Padding = New Thickness(10, 6, 10, 6),
            .VerticalContentAlignment = VerticalAlignment.Center
        }
        ' The dot is green when article.HasBarcodeChangePreview accepts the current text and red
        ' otherwise. It starts red.
        Dim statusDot = New Ellipse With {.Width = 14, .Height = 14, .Fill = Brushes.IndianRed, .Stroke = Brushes.IndianRed, .VerticalAlignment = VerticalAlignment.Center}

        Dim updateDialogStatus As Action = Sub()
                                               Dim modelPreview = barcodeTextBox.Text
                                               Dim hasPreview = article.HasBarcodeChangePreview(modelPreview)
                                               statusDot.Fill = If(hasPreview, Brushes.MediumSeaGreen, Brushes.IndianRed)
                                               statusDot.Stroke = If(hasPreview, Brushes.MediumSeaGreen, Brushes.IndianRed)
                                           End Sub

        ' The colour is recomputed only on TextChanged, so the dot stays red until the text first
        ' changes, even if the starting barcode would pass.
        AddHandler barcodeTextBox.TextChanged, Sub()
                                                   updateDialogStatus()
                                               End Sub

        Dim saveBarcode As Action = Sub()
                                        ' selectedBarcode is written before the dialog closes, and
                                        ' ShowArticleBarcodeDialog reads it after ShowDialog
                                        ' returns. A blank box yields an empty string.
                                        selectedBarcode = barcodeTextBox.Text.Trim()
                                        dialog.DialogResult = True
                                        dialog.Close()
                                    End Sub

        Dim cancelDialog As Action = Sub()
                                         dialog.DialogResult = False
                                         dialog.Close()
                                     End Sub

        ' When GenerateSystemBarcode returns a valid EAN-8 or EAN-13, its last digit is replaced.
        ' For example, 4006381333931 becomes 4006381333930. Any other value goes into the box
        ' unchanged.
        Dim applySystemBarcode As Action = Sub()
                                               Dim sysBarcode = GenerateSystemBarcode(article.Group_ID, False)
                                               ' Ако е затворен EAN-13 → ставаме, каде на крајот има 0
                                               If IsClosedEanBarcode(sysBarcode) Then
                                                   barcodeTextBox.Text = sysBarcode.Substring(0, sysBarcode.Length - 1) & "0"
                                               Else
                                                   barcodeTextBox.Text = sysBarcode
                                               End If
                                               ' The caret moves to the end so that further typing
                                               ' appends. Setting Text also fires TextChanged,
                                               ' which refreshes the status dot.
                                               barcodeTextBox.CaretIndex = barcodeTextBox.Text.Length
                                           End Sub

        ' Keys are caught in the preview phase and marked handled, so the TextBox itself never
        ' processes Enter, Escape or F3.
        AddHandler barcodeTextBox.PreviewKeyDown, Sub(s, e)
                                                      If e.Key = Key.Enter OrElse e.Key = Key.Return Then
                                                          e.Handled = True
                                                          saveBarcode()

                                                      ElseIf e.Key = Key.Escape Then
                                                          e.Handled = True
                                                          cancelDialog()
                                                      ElseIf e.Key = Key.F3 Then
                                                          e.Handled = True
                                                          applySystemBarcode()
                                                      End If
                                                  End Sub

        ' WindowStyle.None removes the system title bar, so only the keys and buttons wired above
        ' close the dialog. Centering on the owner relies on Window.GetWindow(Me) finding the host
        ' window.
        dialog = New Window With {
            .Title = Tr("Внеси баркод"),
            .Owner = Window.GetWindow(Me),
            .WindowStartupLocation = WindowStartupLocation.CenterOwner,
            .Width = 560,
            .Height = 300,
            .MinWidth = 520,
            .MinHeight = 280,
            .Background = New SolidColorBrush(Color.FromRgb(7, 19, 31)),
            .Foreground = Brushes.White,
            .ResizeMode = ResizeMode.NoResize,
            .WindowStyle = WindowStyle.None
        }

        ' Rows hold, in order, the heading, the article name, the input, a star-sized filler that
        ' absorbs extra height, and the buttons.
        Dim content = New Grid With {.Margin = New Thickness(22)}
        content.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        content.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        content.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        content.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(1, GridUnitType.Star)})
        content.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})

        content.Children.Add(New TextBlock With {
            .Text = Tr("Внеси баркод"),
            .Foreground = New SolidColorBrush(Color.FromRgb(244, 251, 255)),
            .FontSize = 22,
            .FontWeight = FontWeights.SemiBold
        })

        Dim articleNameText = New TextBlock With {
            .Text = If(article.Name, String.Empty),
            .Foreground = New SolidColorBrush(Color.FromRgb(156, 196, 218)),
            .FontSize = 14,
            .TextWrapping = TextWrapping.Wrap,
            .Margin = New Thickness(0, 10, 0, 16)
        }
        Grid.SetRow(articleNameText, 1)
        content.Children.Add(articleNameText)

        Dim inputRow = New Grid()
        inputRow.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})
        inputRow.ColumnDefinitions.Add(New ColumnDefinition With {.Width = GridLength.Auto})
        ' The text box takes the star column and the status dot sits in the auto-sized column to
        ' its right.
        inputRow.Children.Add(barcodeTextBox)
        Grid.SetColumn(statusDot, 1)
        statusDot.Margin = New Thickness(12, 0, 0, 0)
        inputRow.Children.Add(statusDot)
        Grid.SetRow(inputRow, 2)
        content.Children.Add(inputRow)

        Dim buttonRow = New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right}
        ' The label names F3 because the PreviewKeyDown handler maps that key to the same action
        ' as this button.
        Dim systemButton = CreateBarcodeDialogButton("F3 " & Tr("Системски баркод"))
        AddHandler systemButton.Click, Sub()
                                           applySystemBarcode()
                                       End Sub
        buttonRow.Children.Add(systemButton)

        Dim cancelButton = CreateBarcodeDialogButton(Tr("Откажи"))
        cancelButton.Margin = New Thickness(10, 0, 0, 0)
        AddHandler cancelButton.Click, Sub()
                                           cancelDialog()
                                       End Sub
        buttonRow.Children.Add(cancelButton)

        Dim saveButton = CreateBarcodeDialogButton(Tr("Зачувај"))
        saveButton.Margin = New Thickness(10, 0, 0, 0)
        saveButton.Background = New SolidColorBrush(Color.FromRgb(166, 246, 220))
        ' The border takes the same brush as the fill, so the highlighted save button shows no
        ' separate outline.
        saveButton.BorderBrush = saveButton.Background
        saveButton.Foreground = New SolidColorBrush(Color.FromRgb(4, 34, 49))
        AddHandler saveButton.Click, Sub()
                                         saveBarcode()
                                     End Sub
        buttonRow.Children.Add(saveButton)

        Grid.SetRow(buttonRow, 4)
        content.Children.Add(buttonRow)

        Dim shell = New Border With {
            .Background = New SolidColorBrush(Color.FromRgb(11, 26, 41)),
            .BorderBrush = New SolidColorBrush(Color.FromRgb(36, 80, 106)),
            .BorderThickness = New Thickness(1),
            .Padding = New Thickness(0),
            .Child = content
        }

        dialog.Content = shell

        ' Focus and SelectAll run once the window is loaded, so the first keystroke replaces the
        ' existing barcode.
        AddHandler dialog.Loaded, Sub()
                                      barcodeTextBox.Focus()
                                      barcodeTextBox.SelectAll()
                                  End Sub


        ' ShowDialog returns a nullable Boolean, and anything other than True, including a plain
        ' Close, becomes Nothing here.
        If Not dialog.ShowDialog().GetValueOrDefault(False) Then
            Return Nothing
        End If

        Return selectedBarcode

    End Function

    ''' <summary>
    ''' Shared factory giving the dialog buttons one look. Callers then adjust margins and, for
    ''' Save, the colours.
    ''' </summary>
    Private Shared Function CreateBarcodeDialogButton(text As String) As Button
        Return New Button With {
            .Content = text,
            .MinWidth = 108,
            .Height = 38,
            .Padding = New Thickness(14, 6, 14, 6),
            .Background = New SolidColorBrush(Color.FromRgb(22, 49, 66)),
            .BorderBrush = New SolidColorBrush(Color.FromRgb(76, 134, 165)),
            .Foreground = New SolidColorBrush(Color.FromRgb(234, 245, 255)),
            .BorderThickness = New Thickness(1),
            .FontSize = 13,
            .FontWeight = FontWeights.SemiBold,
            .Cursor = System.Windows.Input.Cursors.Hand
        }
    End Function

    ''' <summary>
    ''' True only for an 8- or 13-digit all-digit string whose last digit equals the check digit
    ''' that CloseEan13 computes for the digits before it.
    ''' </summary>
    Private Shared Function IsClosedEanBarcode(barcode As String) As Boolean
        If barcode.Length <> 8 AndAlso barcode.Length <> 13 Then
            Return False
        End If

        If Not barcode.All(AddressOf Char.IsDigit) Then
            Return False
        End If

        ' For 13 digits the comparison covers the whole closed code. For 8 digits, the seven data
        ' digits are padded to twelve with five leading zeros, and Substring(5) keeps the last
        ' eight characters. The zeros add nothing to the sum, and the seven digits land on weights
        ' 3,1,3,1,3,1,3, which matches the EAN-8 weighting.
        Return String.Equals(barcode, CloseEan13(barcode.Substring(0, barcode.Length - 1)).Substring(13 - barcode.Length), StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' Returns twelve digits followed by their EAN-13 check digit. Non-digit characters are dropped
    ''' first, and a Nothing input is treated as empty.
    ''' </summary>
    Private Shared Function CloseEan13(value As String) As String
        Dim digits = New String((If(value, String.Empty)).Where(AddressOf Char.IsDigit).ToArray())

        ' Short input is left-padded with zeros and long input is cut to its first twelve digits.
        ' For example, "123" becomes "000000000123".
        If digits.Length < 12 Then
            digits = digits.PadLeft(12, "0"c)
        ElseIf digits.Length > 12 Then
            digits = digits.Substring(0, 12)
        End If

        Dim sum = 0
        ' Digits at even positions count once and digits at odd positions count three times. For
        ' "000000000123" that gives 1×3 + 2 + 3×3 = 14.
        For i = 0 To digits.Length - 1
            Dim digit = Integer.Parse(digits(i).ToString(), CultureInfo.InvariantCulture)
            sum += If(i Mod 2 = 0, digit, digit * 3)
        Next

        ' The outer Mod keeps the result a single digit when the sum is a multiple of ten. A sum
        ' of 14 gives (10 - 4) Mod 10 = 6, so the result is "0000000001236". A sum of 0 gives 0.
        Dim controlDigit = (10 - (sum Mod 10)) Mod 10
        Return digits & controlDigit.ToString(CultureInfo.InvariantCulture)

    End Function

    ''' <summary>
    ''' Shows a modal, searchable list of groups with the current group preselected. It returns the
    ''' confirmed ArticleGroup, or Nothing if the user closed or cancelled. Choosing the ID 0 entry
    ''' returns that entry, not Nothing.
    ''' </summary>
    Private Function ShowArticleGroupPicker(currentGroupId As Integer) As ArticleGroup

        Dim articleGroups = LoadArticleGroups()
        ' A pseudo-group with ID 0 is added at the top. Because ApplyArticleGroupNames only names
        ' IDs above zero, this entry stands for having no group. Inserting is safe because
        ' LoadArticleGroups builds a new list on every call.
        articleGroups.Insert(0, New ArticleGroup With {.ID = 0, .Name = "Без група"})

        ' filteredGroups always mirrors what the grid shows. The confirm paths fall back to its
        ' first item when nothing is selected.
        Dim filteredGroups = New List(Of ArticleGroup)(articleGroups)

        ' The picker also has no system title bar, so the custom title bar below provides dragging
        ' and closing.
        Dim pickerWindow = New Window With {
            .Title = "Избор на група",
            .Owner = Window.GetWindow(Me),
            .WindowStartupLocation = WindowStartupLocation.CenterOwner,
            .Width = 520,
            .Height = 520,
            .MinWidth = 420,
            .MinHeight = 360,
            .Background = New SolidColorBrush(Color.FromRgb(8, 21, 31)),
            .Foreground = New SolidColorBrush(Color.FromRgb(210, 210, 220)),
            .ResizeMode = ResizeMode.NoResize,
            .WindowStyle = WindowStyle.None
        }

        Dim resultBorder = New Border With {
            .Background = New SolidColorBrush(Color.FromRgb(7, 19, 31)),
            .BorderBrush = New SolidColorBrush(Color.FromRgb(96, 191, 224)),
            .BorderThickness = New Thickness(1),
            .CornerRadius = New CornerRadius(14)
        }

        Dim layout = New Grid()
        layout.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(56)})     ' header
        layout.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(1, GridUnitType.Star)})        ' content
        layout.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(70)})    ' buttons
        resultBorder.Child = layout

        Dim titleBar = New Grid With {.Background = New SolidColorBrush(Color.FromRgb(8, 21, 31))}
        titleBar.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})
        titleBar.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(54)})

        ' DragMove is called only while the left button is pressed, because WPF throws if it is
        ' called otherwise.
        AddHandler titleBar.MouseLeftButtonDown, Sub(s, e)
                                                     If e.ButtonState = MouseButtonState.Pressed Then
                                                         pickerWindow.DragMove()
                                                     End If
                                                 End Sub

        Dim titlePanel = New StackPanel With {.Orientation = Orientation.Horizontal, .VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(20, 0, 0, 0)}
        titlePanel.Children.Add(New Ellipse With {.Width = 11, .Height = 11, .Fill = New SolidColorBrush(Color.FromRgb(87, 230, 219)), .VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(0, 0, 12, 0)})
        titlePanel.Children.Add(New TextBlock With {.Text = "Избор на група", .FontSize = 16, .FontWeight = FontWeights.SemiBold, .Foreground = New SolidColorBrush(Color.FromRgb(244, 251, 255)), .VerticalAlignment = VerticalAlignment.Center})
        titleBar.Children.Add(titlePanel)

        ' Closing from here leaves pickerReady False, so the method returns Nothing.
        Dim titleCloseButton = CreateTitleCloseButton()
        AddHandler titleCloseButton.Click, Sub()
                                               pickerWindow.Close()
                                           End Sub

        Grid.SetColumn(titleCloseButton, 1)
        titleBar.Children.Add(titleCloseButton)

        layout.Children.Add(titleBar)
        Dim content = New Grid With {.Margin = New Thickness(20, 18, 20, 0)}
        content.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        content.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        content.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(1, GridUnitType.Star)})

        Grid.SetRow(content, 1)
        layout.Children.Add(content)

        content.Children.Add(New TextBlock With {
            .Text = "Група на артикл",
            .FontSize = 20,
            .FontWeight = FontWeights.SemiBold,
            .Foreground = New SolidColorBrush(Color.FromRgb(255, 255, 255)),
            .Margin = New Thickness(0, 0, 0, 14)
        })

        Dim searchBox = New TitledTextbox With {
            .Margin = New Thickness(0, 0, 0, 14),
            .Title = "Пребарување",
            .TitleWidth = New GridLength(130)
        }

        Grid.SetRow(searchBox, 1)
        content.Children.Add(searchBox)

        ' The grid starts out bound to the full list, which includes the ID 0 entry. The search
        ' handler later swaps in filtered copies.
        Dim groupsGrid = New DataGrid With {
            .AutoGenerateColumns = False,
            .IsReadOnly = True,
            .CanUserAddRows = False,
            .CanUserDeleteRows = False,
            .HeadersVisibility = DataGridHeadersVisibility.Column,
            .SelectionMode = DataGridSelectionMode.Single,
            .SelectionUnit = DataGridSelectionUnit.FullRow,
            .ItemsSource = articleGroups,
            .Background = New SolidColorBrush(Color.FromRgb(15, 34, 51)),
            .Foreground = New SolidColorBrush(Color.FromRgb(210, 210, 220)),
            .RowBackground = New SolidColorBrush(Color.FromRgb(16, 33, 49)),
            .AlternatingRowBackground = New SolidColorBrush(Color.FromRgb(19, 39, 59)),
            .BorderBrush = New SolidColorBrush(Color.FromRgb(52, 109, 137)),
            .BorderThickness = New Thickness(1),
            .GridLinesVisibility = DataGridGridLinesVisibility.Horizontal,
            .HorizontalGridLinesBrush = New SolidColorBrush(Color.FromRgb(23, 56, 75)),
            .RowHeight = 38,
            .ColumnHeaderHeight = 38,
            .ColumnHeaderStyle = CreatePickerHeaderStyle(),
            .CellStyle = CreatePickerCellStyle(),
            .RowStyle = CreatePickerRowStyle()
        }

        Dim pickerTextElementStyle = CreatePickerTextElementStyle()

        groupsGrid.Columns.Add(New DataGridTextColumn With {
            .Header = "ID",
            .Binding = New Binding("ID"),
            .Width = New DataGridLength(70),
            .ElementStyle = pickerTextElementStyle
        })

        groupsGrid.Columns.Add(New DataGridTextColumn With {
            .Header = "Назив",
            .Binding = New Binding("Name"),
            .Width = New DataGridLength(1, DataGridLengthUnitType.Star),
            .ElementStyle = pickerTextElementStyle
        })

        Grid.SetRow(groupsGrid, 2)
        content.Children.Add(groupsGrid)

        ' Passing 0 preselects the pseudo-group. An ID with no match leaves nothing selected until
        ' the user picks a row or confirms, which then takes the first row.
        Dim pickerSelected = articleGroups.FirstOrDefault(Function(group) group.ID = currentGroupId)
        If pickerSelected IsNot Nothing Then
            groupsGrid.SelectedItem = pickerSelected
            groupsGrid.ScrollIntoView(pickerSelected)
        End If

        Dim buttonPanel = New StackPanel With {
            .Orientation = Orientation.Horizontal,
            .HorizontalAlignment = HorizontalAlignment.Right,
            .VerticalAlignment = VerticalAlignment.Center,
            .Margin = New Thickness(0, 0, 20, 0)
        }

        Dim selectButton = CreatePickerButton("Избери", True)
        Dim cancelButton = CreatePickerButton("Откажи", False)
        buttonPanel.Children.Add(selectButton)
        buttonPanel.Children.Add(cancelButton)

        Grid.SetRow(buttonPanel, 2)
        layout.Children.Add(buttonPanel)

        ' Only the three confirm paths set this flag. Every other way of closing leaves it False.
        Dim pickerReady = False

        ' Confirming with no selection picks the first visible group. If the filter has emptied
        ' the list, the picker stays open.
        AddHandler selectButton.Click, Sub()
                                           Dim selected = TryCast(groupsGrid.SelectedItem, ArticleGroup)
                                           If selected Is Nothing AndAlso filteredGroups.Any() Then
                                               groupsGrid.SelectedItem = filteredGroups(0)
                                           End If

                                           If groupsGrid.SelectedItem Is Nothing Then
                                               Return
                                           End If

                                           pickerReady = True
                                           pickerWindow.Close()
                                       End Sub
        AddHandler cancelButton.Click, Sub()
                                           pickerWindow.Close()
                                       End Sub
        AddHandler groupsGrid.MouseDoubleClick, Sub(s, mouseEvent)
                                                    ' Only a double-click on a data row confirms; headers, scroll bars
                                                    ' and empty space are ignored.
                                                    Dim clickedElement As DependencyObject = TryCast(mouseEvent.OriginalSource, DependencyObject)
                                                    ' ContainerFromElement walks up from the clicked
                                                    ' element to the item container that holds it, and a
                                                    ' DataGridRow is required before the double-click
                                                    ' counts.
                                                    If clickedElement Is Nothing OrElse Not TypeOf ItemsControl.ContainerFromElement(groupsGrid, clickedElement) Is DataGridRow Then Return
                                                    Dim selected = TryCast(groupsGrid.SelectedItem, ArticleGroup)
                                                    If selected Is Nothing AndAlso filteredGroups.Any() Then
                                                        groupsGrid.SelectedItem = filteredGroups(0)
                                                    End If

                                                    If groupsGrid.SelectedItem Is Nothing Then
                                                        Return
                                                    End If

                                                    pickerReady = True
                                                    pickerWindow.Close()
                                                End Sub
        ' Handled in the preview phase so the DataGrid's own Enter handling, which moves to the
        ' next row, does not run before the selection is confirmed.
        AddHandler groupsGrid.PreviewKeyDown, Sub(s, e)
                                           If e.Key = Key.Enter OrElse e.Key = Key.Return Then
                                               e.Handled = True
                                               Dim selected = TryCast(groupsGrid.SelectedItem, ArticleGroup)
                                               If selected Is Nothing AndAlso filteredGroups.Any() Then
                                                   groupsGrid.SelectedItem = filteredGroups(0)
                                               End If

                                               If groupsGrid.SelectedItem Is Nothing Then
                                                   Return
                                               End If

                                               pickerReady = True
                                               pickerWindow.Close()
                                           ElseIf e.Key = Key.Escape Then
                                               e.Handled = True
                                               pickerWindow.Close()
                                           End If
                                       End Sub

        ' A blank or whitespace query restores a copy of the full list. Otherwise groups are kept
        ' whose Name contains the query, ignoring case in the current culture. Groups with a
        ' Nothing name are dropped. For example, the query "ab" matches a group named "Labels".
        AddHandler searchBox.TextChanged, Sub(s, e)
                                              Dim query = If(searchBox.Text, String.Empty).Trim()

                                              filteredGroups = If(String.IsNullOrWhiteSpace(query),
                                                  New List(Of ArticleGroup)(articleGroups),
                                                  articleGroups.Where(Function(group)
                                                                          Return group.Name IsNot Nothing AndAlso group.Name.IndexOf(query, StringComparison.CurrentCultureIgnoreCase) >= 0
                                                                      End Function).ToList())

                                              groupsGrid.ItemsSource = filteredGroups

                                              ' A selection that is filtered out is cleared, so a
                                              ' following Enter or Select confirms the first match
                                              ' instead of a hidden row.
                                              If groupsGrid.SelectedItem IsNot Nothing AndAlso Not filteredGroups.Contains(TryCast(groupsGrid.SelectedItem, ArticleGroup)) Then
                                                  groupsGrid.SelectedItem = Nothing
                                              End If
                                          End Sub

        ' Focus starts in the search box so the user can type a filter straight away.
        AddHandler pickerWindow.Loaded, Sub(s, e)
                                            searchBox.Focus()
                                            searchBox.SelectAll()
                                        End Sub

        pickerWindow.Content = resultBorder
        pickerWindow.ShowDialog()

        ' The row selected at close time is returned only after a confirm. Otherwise the result is
        ' Nothing.
        Return If(pickerReady, TryCast(groupsGrid.SelectedItem, ArticleGroup), Nothing)

    End Function

    ''' <summary>
    ''' Fetches article groups through the company's parent connection, asking for the
    ''' articles_groups records with name ASC as the ordering argument. A blank response or a JSON
    ''' null both give an empty list, never Nothing.
    ''' </summary>
    Private Function LoadArticleGroups() As List(Of ArticleGroup)

        Dim result = Company.Parent_Connection.Get_Records("articles_groups", "", "name ASC", "")
        If String.IsNullOrWhiteSpace(result) Then
            Return New List(Of ArticleGroup)()
        End If

        Return If(JsonConvert.DeserializeObject(Of List(Of ArticleGroup))(result), New List(Of ArticleGroup)())

    End Function

    ''' <summary>
    ''' Sets Group_Name on every loaded article from its Group_ID, using an empty string when the ID
    ''' is missing, zero or unknown.
    ''' </summary>
    Private Sub ApplyArticleGroupNames()

        If Company Is Nothing OrElse _allArticles.Count = 0 Then
            Return
        End If

        Dim groupSource As List(Of ArticleGroup)
        ' The cached Company.ArticlesGroups list is reused only on a loopback connection and only
        ' when it exists. Every other case fetches a fresh list.
        If IsLocalCompanyConnection(Company) AndAlso Company.ArticlesGroups?.List IsNot Nothing Then
            groupSource = Company.ArticlesGroups.List
        Else
            groupSource = LoadArticleGroups()
        End If

        ' Grouping by ID before building the dictionary tolerates duplicate IDs, where
        ' ToDictionary alone would throw; the first name for each ID wins.
        Dim groupNames = groupSource _
            .GroupBy(Function(group) group.ID) _
            .ToDictionary(Function(group) group.Key, Function(group) group.First().Name)

        For Each article In _allArticles
            ' A Nothing Group_ID becomes 0. For example, with the map {5: "Drinks"}, ID 5 gets
            ' "Drinks", while IDs 9, 0 and Nothing all get an empty string.
            Dim groupId = If(article.Group_ID, 0)
            If groupId > 0 AndAlso groupNames.ContainsKey(groupId) Then
                article.Group_Name = groupNames(groupId)
            Else
                article.Group_Name = String.Empty
            End If
        Next

    End Sub

    ''' <summary>
    ''' True when the parent connection's server address is a loopback name. A missing company,
    ''' connection or address, or a blank address, gives False.
    ''' </summary>
    Private Shared Function IsLocalCompanyConnection(company As Company) As Boolean
        Dim serverAddress = company?.Parent_Connection?.Server_Address
        If String.IsNullOrWhiteSpace(serverAddress) Then Return False

        ' The address is trimmed and lower-cased first, so " LocalHost " normalises to "localhost"
        ' and matches. The comparison is exact apart from that, so any other text, including one
        ' with a port appended, does not match.
        Dim normalized = serverAddress.Trim().ToLowerInvariant()
        Return normalized = "localhost" OrElse normalized = "127.0.0.1" OrElse normalized = "::1"

    End Function

End Class
