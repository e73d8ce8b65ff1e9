' Exports the article list shown in the grid to a CSV file and imports a CSV file back into the
' company's articles table. Export runs the visible articles through GetCsvColumnValue and
' EscapeCsv in the order of ArticleCsvColumns; import reverses this with SplitCsvRecords and
' ParseCsvLine, maps each row by header name, then matches it to an existing article by id or code
' to choose an update or an insert. Both paths need Company to be set and share ArticleCsvColumns,
' which fixes the export column order and the set of columns read on import. Each insert or update
' is sent as its own Zallavex_Module.Get_Data request, and the article list is reloaded only after
' the whole file has gone through.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.Win32

Partial Public Class ArticlesMain
    Inherits UserControl

    Private Sub ExportButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Without a company there is no connection or table prefix to use, so the click does
        ' nothing.
        If Company Is Nothing Then Exit Sub

        Try
            Dim dialog As New SaveFileDialog With {
                .Title = Tr("Експорт на артикли"),
                .Filter = "CSV (*.csv)|*.csv",
                .FileName = $"articles_{DateTime.Now:yyyyMMdd_HHmm}.csv",
                .AddExtension = True,
                .DefaultExt = ".csv"
            }

            ' A cancelled or dismissed dialog returns False or Nothing, and both end the export
            ' before any file is written.
            If Not dialog.ShowDialog(Window.GetWindow(Me)).GetValueOrDefault(False) Then Exit Sub

            ' Taken only after the user picks a file, so the export reflects the grid as it is at
            ' that moment.
            Dim articles = GetVisibleArticlesForExport()
            Dim csv = New StringBuilder()
            ' The header row goes through the same escaping as the data rows, so the import can
            ' parse it with ParseCsvLine.
            csv.AppendLine(String.Join(",", ArticleCsvColumns.Select(Function(column) EscapeCsv(column))))

            For Each article In articles
                ' One line per article, with the columns in the same order as the header. A value
                ' holding a comma, quote or line break is quoted, so the file can still be read
                ' back even though a record may span several physical lines.
                csv.AppendLine(String.Join(",", ArticleCsvColumns.Select(Function(column) EscapeCsv(GetCsvColumnValue(article, column)))))
            Next

            ' The byte order mark identifies the file as UTF-8, and File.ReadAllText on import
            ' strips it again.
            File.WriteAllText(dialog.FileName, csv.ToString(), New UTF8Encoding(True))
            ' The count is the number of articles taken from the grid, which equals the number of
            ' data rows written.
            MessageBox.Show(String.Format(Tr("Експортирани се {0} артикли."), articles.Count), Tr("Експорт"), MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Tr("Грешка при експорт"), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub ImportButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If Company Is Nothing Then Exit Sub

        Try
            Dim dialog As New OpenFileDialog With {
                .Title = Tr("Импорт на артикли"),
                .Filter = "CSV (*.csv)|*.csv|All files (*.*)|*.*",
                .Multiselect = False
            }

            If Not dialog.ShowDialog(Window.GetWindow(Me)).GetValueOrDefault(False) Then Exit Sub

            ' Item1 is the inserted count and Item2 the updated count, so the message's first
            ' placeholder gets the updates and its second gets the inserts.
            Dim result = ImportArticlesFromCsv(dialog.FileName)
            ' Skipped when the import throws, because control then goes straight to the Catch.
            ' Rows sent before the failing one have still been submitted.
            ReloadArticles()
            MessageBox.Show(String.Format(Tr("Импортот е завршен. Ажурирани: {0}. Нови: {1}."), result.Item2, result.Item1), Tr("Импорт"), MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Tr("Грешка при импорт"), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Uses the grid's ItemsSource when it is a sequence of articles, so the export follows
    ''' whatever list the grid is showing. Otherwise it falls back to the full list, or to an empty
    ''' list when that has not been loaded. ToList returns a separate list, so changes to the source
    ''' during the export do not affect it.
    ''' </summary>
    Private Function GetVisibleArticlesForExport() As List(Of Article)
        If TryCast(ArticlesDataGrid.ItemsSource, IEnumerable(Of Article)) IsNot Nothing Then
            Return CType(ArticlesDataGrid.ItemsSource, IEnumerable(Of Article)).ToList()
        End If

        Return If(_allArticles, New List(Of Article)()).ToList()
    End Function


    Private Function ImportArticlesFromCsv(ByVal fileName As String) As (Integer, Integer)
        ' The text is split into records before blank ones are dropped, so a line break inside a
        ' quoted field stays part of its record. Whitespace-only records, such as blank lines
        ' between rows, are removed.
        Dim lines = SplitCsvRecords(File.ReadAllText(fileName, Encoding.UTF8)).Where(Function(line) Not String.IsNullOrWhiteSpace(line)).ToList()
        ' Needs at least a header record and one data record. A file holding only a header is
        ' rejected.
        If lines.Count < 2 Then Throw New Exception(Tr("CSV фајлот нема податоци за импорт."))

        Dim headers = ParseCsvLine(lines(0)).Select(Function(header) header.Trim()).ToList()
        ' Headers are trimmed and matched without regard to case, so " Code" and "code" point to
        ' the same column. Two headers that differ only in case or surrounding spaces make
        ' ToDictionary throw, which stops the import before anything is written.
        Dim indexByHeader = headers.Select(Function(header, index) New With {.Header = header, .Index = index}).ToDictionary(Function(item) item.Header, Function(item) item.Index, StringComparer.OrdinalIgnoreCase)

        For Each requiredColumn In {"code", "name"}
            If Not indexByHeader.ContainsKey(requiredColumn) Then Throw New Exception(String.Format(Tr("Недостасува задолжителна CSV колона: {0}"), requiredColumn))
        Next

        ' Both lookups are built once from the loaded articles and are not updated inside the
        ' loop. Two CSV rows that carry the same unknown code both become inserts.
        Dim existingById = If(_allArticles, New List(Of Article)()) _
            .Where(Function(article) article.ID > 0) _
            .ToDictionary(Function(article) article.ID, Function(article) article)
        ' When several loaded articles share a code, the first one in the list is the one a CSV
        ' row with that code will update.
        Dim existingByCode = If(_allArticles, New List(Of Article)()) _
            .Where(Function(article) article.Code.HasValue) _
            .GroupBy(Function(article) article.Code.Value) _
            .ToDictionary(Function(group) group.Key, Function(group) group.First())

        Dim inserted As Integer = 0
        Dim updated As Integer = 0

        For Each line In lines.Skip(1)
            Dim values = ParseCsvLine(line)
            Dim row = BuildCsvRow(indexByHeader, values)
            Dim csvId = GetCsvInteger(row, "id")
            Dim csvCode = GetCsvInteger(row, "code")
            Dim existing As Article = Nothing

            ' The id takes priority. A row with id 5 and code 100 updates article 5 when it
            ' exists, even if article 100 is a different one. An id that is unparsable or unknown
            ' falls through to the code match, and if that also fails the row is inserted.
            If csvId.HasValue AndAlso existingById.TryGetValue(csvId.Value, existing) Then
                UpdateArticleFromCsv(existing.ID, row)
                updated += 1
            ElseIf csvCode.HasValue AndAlso existingByCode.TryGetValue(csvCode.Value, existing) Then
                UpdateArticleFromCsv(existing.ID, row)
                updated += 1
            Else
                InsertArticleFromCsv(row)
                inserted += 1
            End If
        Next

        Return (inserted, updated)
    End Function

    ''' <summary>
    ''' Keeps only the known article columns that appear in the header and fall within the row's
    ''' value count. A short row such as "7,Tea" under a three-column header leaves the third column
    ''' absent rather than empty, so an update leaves that field unchanged. Header columns outside
    ''' ArticleCsvColumns are ignored.
    ''' </summary>
    Private Function BuildCsvRow(ByVal indexByHeader As Dictionary(Of String, Integer), ByVal values As List(Of String)) As Dictionary(Of String, String)
        Dim row As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each column In ArticleCsvColumns
            Dim index As Integer = -1
            If indexByHeader.TryGetValue(column, index) AndAlso index >= 0 AndAlso index < values.Count Then
                row(column) = values(index)
            End If
        Next
        Return row
    End Function
    ''' <summary>
    ''' The row is turned into column/value pairs and sent as an insert into the company's prefixed
    ''' articles table. A missing or unsuccessful response throws, which ends the whole import.
    ''' </summary>
    Private Sub InsertArticleFromCsv(ByVal row As Dictionary(Of String, String))
        Dim insertData As New Insert_Data With {
            .Database = Company.Parent_Connection.Database,
            .Table = $"{Company.Prefix}articles",
            .List = BuildArticlePairsFromCsv(row)
        }
        Dim data_input As New Data_In(Company.Parent_Connection.User, Operation_Type.Insert) With {.Insert_Data = insertData}
        Dim data_output = Zallavex_Module.Get_Data(data_input, Company.Parent_Connection.Server_Address)
        If data_output Is Nothing OrElse Not data_output.Success Then Throw New Exception(If(data_output?.Message, "Неуспешен внес на артикл."))
    End Sub

    ''' <summary>
    ''' Works like the insert, but targets the single article with the given ID and writes only the
    ''' columns present in the row.
    ''' </summary>
    Private Sub UpdateArticleFromCsv(ByVal articleId As Integer, ByVal row As Dictionary(Of String, String))
        Dim updateData As New Update_Data With {
            .Database = Company.Parent_Connection.Database,
            .Tables = New List(Of String) From {$"{Company.Prefix}articles"},
            .ID = articleId,
            .Columns = BuildArticlePairsFromCsv(row)
        }
        Dim data_input As New Data_In(Company.Parent_Connection.User, Operation_Type.Update) With {.Update_Data = updateData}
        Dim data_output = Zallavex_Module.Get_Data(data_input, Company.Parent_Connection.Server_Address)
        If data_output Is Nothing OrElse Not data_output.Success Then Throw New Exception(If(data_output?.Message, String.Format(Tr("Неуспешно ажурирање на артикл ID {0}."), articleId)))
    End Sub

    Private Function BuildArticlePairsFromCsv(ByVal row As Dictionary(Of String, String)) As List(Of Insert_Pair)
        Dim pairs As New List(Of Insert_Pair)()
        ' The id column is never written, because it only identifies the target row. Columns
        ' rejected by IsCsvImportWriteColumn are skipped as well.
        For Each column In ArticleCsvColumns.Where(Function(item) Not String.Equals(item, "id", StringComparison.OrdinalIgnoreCase) AndAlso IsCsvImportWriteColumn(item))
            If row.ContainsKey(column) Then
                ' An empty or "null" barcode is left out instead of being written. On update the
                ' stored barcode stays as it is, and on insert no barcode is supplied.
                If String.Equals(column, "barcode", StringComparison.OrdinalIgnoreCase) AndAlso IsEmptyCsvDatabaseValue(row(column)) Then
                    Continue For
                End If

                Dim propertyName = GetArticlePropertyNameFromCsvColumn(column)
                ' The text is first parsed into a value of the article property's type, then
                ' converted to the form the database expects for that property.
                Dim value = ParseCsvPropertyValue(propertyName, row(column))
                pairs.Add(New Insert_Pair(column, ConvertValueForDatabase(propertyName, value)))
            End If
        Next

        ' A row that ends up with no writable columns throws. For example, a row that fills only
        ' id and an empty barcode stops the import.
        If pairs.Count = 0 Then Throw New Exception("CSV редот нема поддржани колони за артикл.")
        Return pairs
    End Function

    Private Shared Function IsEmptyCsvDatabaseValue(ByVal value As String) As Boolean
        Dim normalized = If(value, String.Empty).Trim()
        ' Whitespace around the value is ignored, so "  NULL " also counts as empty.
        Return normalized = String.Empty OrElse normalized.Equals("null", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function IsCsvImportWriteColumn(ByVal column As String) As Boolean
        ' is_decimal_quantity is exported but never imported. Every other column is allowed
        ' through.
        Select Case column
            Case "is_decimal_quantity"
                Return False
            Case Else
                Return True
        End Select
    End Function


    ''' <summary>
    ''' Splits one record on commas outside quotes. Inside quotes, a doubled quote stands for one
    ''' literal quote. For example, a,"b,""c""",d gives a, b,"c" and d. The quote characters that
    ''' open and close a field are dropped, and a trailing comma yields a final empty value.
    ''' </summary>
    Private Shared Function ParseCsvLine(ByVal line As String) As List(Of String)
        Dim values As New List(Of String)()
        Dim current As New StringBuilder()
        Dim inQuotes As Boolean = False

        For index = 0 To line.Length - 1
            Dim currentChar = line(index)
            If currentChar = """"c Then
                If inQuotes AndAlso index + 1 < line.Length AndAlso line(index + 1) = """"c Then
                    current.Append(""""c)
                    ' Skips the second quote of the pair, so the loop resumes after the escaped
                    ' quote.
                    index += 1
                Else
                    inQuotes = Not inQuotes
                End If
            ElseIf currentChar = ","c AndAlso Not inQuotes Then
                values.Add(current.ToString())
                current.Clear()
            Else
                current.Append(currentChar)
            End If
        Next

        ' The last field has no comma after it, so it is added once the loop ends. An empty line
        ' therefore gives one empty value.
        values.Add(current.ToString())
        Return values
    End Function

    ''' <summary>
    ''' Breaks the file into records on CR, LF or CRLF outside quotes. Quotes are kept in the text
    ''' for ParseCsvLine to interpret. An escaped "" flips the quote state twice and so leaves it
    ''' unchanged.
    ''' </summary>
    Private Shared Function SplitCsvRecords(ByVal text As String) As List(Of String)
        Dim records As New List(Of String)()
        Dim current As New StringBuilder()
        Dim inQuotes As Boolean = False

        For index = 0 To text.Length - 1
            Dim currentChar = text(index)
            If currentChar = """"c Then
                inQuotes = Not inQuotes
                current.Append(currentChar)
            ElseIf (currentChar = ControlChars.Cr OrElse currentChar = ControlChars.Lf) AndAlso Not inQuotes Then
                ' A CRLF pair counts as one break, so it does not produce an extra empty record.
                If currentChar = ControlChars.Cr AndAlso index + 1 < text.Length AndAlso text(index + 1) = ControlChars.Lf Then index += 1
                records.Add(current.ToString())
                current.Clear()
            Else
                current.Append(currentChar)
            End If
        Next

        ' Text after the last line break becomes a final record, but a file ending in a line break
        ' adds no empty record.
        If current.Length > 0 Then records.Add(current.ToString())
        Return records
    End Function

    Private Shared Function EscapeCsv(ByVal value As String) As String
        Dim normalized = If(value, String.Empty)
        If normalized.Contains(","c) OrElse normalized.Contains(""""c) OrElse normalized.Contains(ControlChars.Cr) OrElse normalized.Contains(ControlChars.Lf) Then
            ' Quotes are doubled and the whole value is wrapped in quotes. For example, He said
            ' "hi" becomes "He said ""hi""".
            Return $"""{normalized.Replace("""", """""")}"""
        End If

        Return normalized
    End Function

    ''' <summary>
    ''' Known columns map to article fields, numbers use the invariant culture and flags are written
    ''' as 1 or 0. An unknown column name gives an empty cell, so the header and the data rows keep
    ''' the same width.
    ''' </summary>
    Private Shared Function GetCsvColumnValue(ByVal article As Article, ByVal column As String) As String
        Select Case column
            Case "id"
                Return article.ID.ToString(CultureInfo.InvariantCulture)
            Case "code"
                Return FormatCsvNullable(article.Code)
            Case "supplier_code"
                Return If(article.Supplier_Code, String.Empty)
            Case "name"
                Return If(article.Name, String.Empty)
            Case "barcode"
                Return If(article.Barcode, String.Empty)
            Case "unit"
                Return If(article.Unit, String.Empty)
            Case "price_in"
                Return FormatCsvNullable(article.Price_In)
            Case "price_out"
                Return FormatCsvNullable(article.Price_Out)
            Case "tax_in"
                Return FormatCsvNullable(article.Tax_In)
            Case "tax_out"
                Return FormatCsvNullable(article.Tax_Out)
            Case "group_id"
                Return FormatCsvNullable(article.Group_ID)
            Case "is_home_made"
                Return FormatCsvBoolean(article.Is_Home_Made)
            Case "is_kitchen"
                Return FormatCsvBoolean(article.Is_Kitchen)
            Case "is_repro"
                Return FormatCsvBoolean(article.Is_Repro)
            Case "is_service"
                Return FormatCsvBoolean(article.Is_Service)
            Case "is_decimal_quantity"
                Return If(article.Is_Decimal_Quantity, "1", "0")
            Case "is_public"
                Return If(article.Is_Public, "1", "0")
            Case Else
                Return String.Empty
        End Select
    End Function

    Private Shared Function FormatCsvNullable(ByVal value As Integer?) As String
        If value Is Nothing Then Return String.Empty
        ' The invariant culture writes 12.5 rather than 12,5, so a decimal comma never clashes
        ' with the field separator and the import reads the same text back.
        Return value.Value.ToString(CultureInfo.InvariantCulture)
    End Function

    Private Shared Function FormatCsvNullable(ByVal value As Decimal?) As String
        If value Is Nothing Then Return String.Empty
        Return value.Value.ToString(CultureInfo.InvariantCulture)
    End Function

    Private Shared Function FormatCsvBoolean(ByVal value As Boolean?) As String
        ' An unset flag is exported as 0, so it cannot be told apart from False.
        Return If(value.GetValueOrDefault(False), "1", "0")
    End Function


    Private Shared Function GetCsvInteger(ByVal row As Dictionary(Of String, String), ByVal column As String) As Integer?
        Dim text As String = Nothing
        ' A missing, blank or unparsable value all give Nothing. For example, "12.0" or "abc"
        ' fails the integer parse, and the row then matches by code or is inserted.
        If Not row.TryGetValue(column, text) OrElse String.IsNullOrWhiteSpace(text) Then Return Nothing

        Dim parsedValue As Integer
        If Integer.TryParse(text.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, parsedValue) Then
            Return parsedValue
        End If

        Return Nothing
    End Function

    Private Function ParseCsvPropertyValue(ByVal propertyName As String, ByVal text As String) As Object
        If IsBooleanToggleProperty(propertyName) Then
            Dim normalized = If(text, String.Empty).Trim()
            ' Only 1, true or yes, in any case and with surrounding spaces, count as set. Any
            ' other text, including an empty cell, turns the flag off.
            Return normalized = "1" OrElse normalized.Equals("true", StringComparison.OrdinalIgnoreCase) OrElse normalized.Equals("yes", StringComparison.OrdinalIgnoreCase)
        End If

        Return ParseTextValue(propertyName, If(text, String.Empty))
    End Function

    ''' <summary>
    ''' Links each CSV column to the Article property used for parsing and conversion. A name not
    ''' listed here throws, which stops the import at the first row that contains that column.
    ''' </summary>
    Private Shared Function GetArticlePropertyNameFromCsvColumn(ByVal column As String) As String
        Select Case column
            Case "code"
                Return NameOf(Article.Code)
            Case "supplier_code"
                Return NameOf(Article.Supplier_Code)
            Case "name"
                Return NameOf(Article.Name)
            Case "barcode"
                Return NameOf(Article.Barcode)
            Case "unit"
                Return NameOf(Article.Unit)
            Case "price_in"
                Return NameOf(Article.Price_In)
            Case "price_out"
                Return NameOf(Article.Price_Out)
            Case "tax_in"
                Return NameOf(Article.Tax_In)
            Case "tax_out"
                Return NameOf(Article.Tax_Out)
            Case "group_id"
                Return NameOf(Article.Group_ID)
            Case "is_home_made"
                Return NameOf(Article.Is_Home_Made)
            Case "is_kitchen"
                Return NameOf(Article.Is_Kitchen)
            Case "is_repro"
                Return NameOf(Article.Is_Repro)
            Case "is_service"
                Return NameOf(Article.Is_Service)
            Case "is_decimal_quantity"
                Return NameOf(Article.Is_Decimal_Quantity)
            Case "is_public"
                Return NameOf(Article.Is_Public)
            Case Else
                Throw New Exception(String.Format(Tr("Неподдржана CSV колона: {0}"), column))
        End Select
    End Function

End Class
