' Builds a read request for yearly log tables covering a date range and sends it through
' Zallavex_Module.Get_Data. It then turns the returned JSON table data into Quick_Report rows and
' aggregates them into a dashboard of totals plus per-user, per-type, per-day, per-tax-rate and
' per-service-amount summaries. Calls run ReadQuickReportDashboard → ReadQuickReports →
' ReadLogMain → BuildReadLogMainRequest, and results come back through ExtractQuickReports and
' BuildDashboard. The only instance state is the connection that supplies the user and database
' name. The Async variants run the same synchronous chain on a thread-pool task.
Imports System.Runtime.CompilerServices
Imports MySql.Data.MySqlClient
Imports Newtonsoft.Json

Public Class Reports
    ''' <summary>
    ''' Not checked in the constructor, so a missing connection, user or database only surfaces when
    ''' a request is built.
    ''' </summary>
    Private ReadOnly Parent_Connection As User_Connection

    Public Sub New(ByVal connection As User_Connection)
        Parent_Connection = connection
    End Sub

    ''' <summary>
    ''' Emits one Table_To_Read per calendar year because each year's log lives in its own
    ''' log_main_&lt;year&gt; table. For example, 30.12.2023 to 02.01.2024 yields log_main_2023
    ''' filtered 2023-12-30 00:00:00 to 2023-12-31 23:59:59, and log_main_2024 filtered 2024-01-01
    ''' 00:00:00 to 2024-01-02 23:59:59.
    ''' </summary>
    Public Function BuildReadLogMainRequest(ByVal fromDate As Date, ByVal toDate As Date) As Data_In
        If Parent_Connection Is Nothing Then Throw New ArgumentNullException(NameOf(Parent_Connection))
        If Parent_Connection.User Is Nothing Then Throw New InvalidOperationException("The connection does not have an assigned user.")
        If String.IsNullOrWhiteSpace(Parent_Connection.Database) Then Throw New InvalidOperationException("The connection does not have a database name.")

        ' Time parts are dropped, and the end is pushed to 23:59:59 of toDate so the inclusive
        ' BETWEEN covers the whole last day.
        Dim fromValue As Date = fromDate.Date
        Dim toValue As Date = toDate.Date.AddDays(1).AddSeconds(-1)

        ' Equal dates pass because toValue was already moved to the end of that day; this only
        ' fires when fromDate falls on a later day than toDate.
        If fromValue > toValue Then Throw New ArgumentException("The start date must be before the end date.")

        Dim requests As New List(Of Table_To_Read)

        For year As Integer = fromValue.Year To toValue.Year
            Dim yearStart As New Date(year, 1, 1)
            Dim yearEnd As New Date(year, 12, 31, 23, 59, 59)
            ' Clamps the year's bounds to the requested range so that only the first and last
            ' years get partial filters.
            Dim rangeStart As Date = If(fromValue > yearStart, fromValue, yearStart)
            Dim rangeEnd As Date = If(toValue < yearEnd, toValue, yearEnd)

            requests.Add(New Table_To_Read With {
                .Database_Name = Parent_Connection.Database,
                .Table_Name = String.Format("log_main_{0}", year),
                .Filter = String.Format("systime between '{0}' and '{1}'", Main_Modul.TimeToSql(rangeStart), Main_Modul.TimeToSql(rangeEnd))
            })
        Next

        ' The request carries the connection's user and the ReadData operation; everything else is
        ' in the table list.
        Return New Data_In(Parent_Connection.User, Operation_Type.ReadData) With {
            .Tables_To_Read = requests
        }
    End Function

    Public Function ReadLogMain(ByVal fromDate As Date, ByVal toDate As Date) As Data_Out
        Return Zallavex_Module.Get_Data(BuildReadLogMainRequest(fromDate, toDate), "")
    End Function

    ''' <summary>
    ''' Produces the same request as indented JSON without sending it.
    ''' </summary>
    Public Function BuildReadLogMainRequestJson(ByVal fromDate As Date, ByVal toDate As Date) As String
        Return JsonConvert.SerializeObject(BuildReadLogMainRequest(fromDate, toDate), Formatting.Indented)
    End Function

    Public Function ReadQuickReports(ByVal fromDate As Date, ByVal toDate As Date) As List(Of Quick_Report)
        Return ExtractQuickReports(ReadLogMain(fromDate, toDate))
    End Function

    Public Function ReadQuickReportDashboard(ByVal fromDate As Date, ByVal toDate As Date) As Quick_Report_Dashboard
        Return BuildDashboard(ReadQuickReports(fromDate, toDate))
    End Function

    ''' <summary>
    ''' A null result or a failed one throws, using the server message when there is one. Missing
    ''' table data yields an empty list instead.
    ''' </summary>
    Public Function ExtractQuickReports(ByVal dataOut As Data_Out) As List(Of Quick_Report)
        If dataOut Is Nothing Then Throw New InvalidOperationException("The server did not return a result.")
        If Not dataOut.Success Then Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(dataOut.Message), "The server returned an error.", dataOut.Message))

        Dim items As New List(Of Quick_Report)

        If dataOut.Tables_Data Is Nothing Then Return items

        For Each table In dataOut.Tables_Data
            items.AddRange(DeserializeQuickReports(table))
        Next

        ' Rows from several year tables are merged into one timeline ordered by Systime, with ID
        ' breaking ties.
        Return items.OrderBy(Function(x) x.Systime).ThenBy(Function(x) x.ID).ToList()
    End Function

    ''' <summary>
    ''' A null input is treated as empty, and the items are re-sorted here, so callers may pass
    ''' unsorted data.
    ''' </summary>
    Public Function BuildDashboard(ByVal items As IEnumerable(Of Quick_Report)) As Quick_Report_Dashboard
        Dim sourceItems As IEnumerable(Of Quick_Report) = If(items, Enumerable.Empty(Of Quick_Report))
        Dim normalizedItems As List(Of Quick_Report) = sourceItems.OrderBy(Function(x) x.Systime).ThenBy(Function(x) x.ID).ToList()
        Dim dayly As List(Of Quick_Dayly_Report) = BuildDailyReports(normalizedItems)

        Dim result As New Quick_Report_Dashboard With {
            .Items = normalizedItems,
            .Daily = dayly
        }

        ' These totals use the raw TotalAmount, so deleted rows are not negated here. "ticket
        ' sold" and "markica sold" must match the whole type case-insensitively, while the deleted
        ' count takes any type containing "deleted".
        result.Overview = New Quick_Report_Overview With {
            .Total_Items = normalizedItems.Count,
            .Total_Amount = normalizedItems.Sum(Function(x) x.TotalAmount),
            .Total_Tax = normalizedItems.Sum(Function(x) x.TotalTaxAmount),
            .Ticket_Sold_Count = normalizedItems.Where(Function(x) IsType(x.Type, "ticket sold")).Count(),
            .Ticket_Sold_Amount = normalizedItems.Where(Function(x) IsType(x.Type, "ticket sold")).Sum(Function(x) x.TotalAmount),
            .Markica_Sold_Count = normalizedItems.Where(Function(x) IsType(x.Type, "markica sold")).Count(),
            .Markica_Sold_Amount = normalizedItems.Where(Function(x) IsType(x.Type, "markica sold")).Sum(Function(x) x.TotalAmount),
            .Deleted_Count = normalizedItems.Where(Function(x) IsDeleted(x.Type)).Count(),
            .Distinct_User_Count = normalizedItems.Select(Function(x) x.User_ID).Distinct().Count(),
            .Distinct_Day_Count = normalizedItems.Select(Function(x) x.Date).Distinct().Count()
        }

        ' Groups are ordered by amount descending, with the label breaking ties; the percentage
        ' scaling is applied afterwards.
        result.By_User = BuildGroupSummary(normalizedItems.GroupBy(Function(x) x.User_ID).Select(Function(g) New Quick_Report_Group_Summary With {
            .Key = g.Key,
            .Label = String.Format("User {0}", g.Key),
            .Count = g.Count,
            .Amount = g.Sum(Function(x) x.TotalAmount),
            .Tax = g.Sum(Function(x) x.TotalTaxAmount)
        }).OrderByDescending(Function(x) x.Amount).ThenBy(Function(x) x.Label).ToList())

        ' Blank or null types are gathered under "(empty)". Key is left unset for these groups.
        result.By_Type = BuildGroupSummary(normalizedItems.GroupBy(Function(x) If(String.IsNullOrWhiteSpace(x.Type), "(empty)", x.Type)).Select(Function(g) New Quick_Report_Group_Summary With {
            .Label = g.Key,
            .Count = g.Count,
            .Amount = g.Sum(Function(x) x.TotalAmount),
            .Tax = g.Sum(Function(x) x.TotalTaxAmount)
        }).OrderByDescending(Function(x) x.Amount).ThenBy(Function(x) x.Label).ToList())

        ' Day totals come from the daily reports' Promet and Tax values, converted so that null or
        ' DBNull counts as 0. Sorting parses the dd.MM.yyyy label back into a date, so the order
        ' is chronological rather than textual.
        result.By_Day = BuildGroupSummary(dayly.Select(Function(x) New Quick_Report_Group_Summary With {
            .Label = x.Date.ToString("dd.MM.yyyy"),
            .Count = x.Items.Count,
            .Amount = SafeObjectDecimal(x.Promet),
            .Tax = SafeObjectDecimal(x.Tax)
        }).OrderBy(Function(x) Date.ParseExact(x.Label, "dd.MM.yyyy", Globalization.CultureInfo.InvariantCulture)).ToList())

        ' Labels such as "5%" and "18%" are sorted numerically after the % is stripped, so 5 comes
        ' before 18.
        result.By_Tax_Type = BuildGroupSummary(BuildTaxTypeSummary(normalizedItems).OrderBy(Function(x) Val(x.Label.Replace("%", ""))).ToList())
        ' Service labels are formatted with group separators, for example "1,000 ден.". Removing
        ' the current culture's separator lets Val read the leading number, 1000, for a numeric
        ' sort.
        result.By_Service_Type = BuildGroupSummary(BuildServiceTypeSummary(normalizedItems).OrderBy(Function(x) Val(x.Label.Replace(Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberGroupSeparator, ""))).ToList())

        Return result
    End Function

    ''' <summary>
    ''' Days are grouped by each row's Date and listed in ascending order, and rows within a day are
    ''' ordered by Systime then ID.
    ''' </summary>
    Public Function BuildDailyReports(ByVal items As IEnumerable(Of Quick_Report)) As List(Of Quick_Dayly_Report)
        Dim sourceItems As IEnumerable(Of Quick_Report) = If(items, Enumerable.Empty(Of Quick_Report))

        Return sourceItems.GroupBy(Function(x) x.Date).OrderBy(Function(x) x.Key).Select(Function(g) New Quick_Dayly_Report With {
            .Date = g.Key,
            .Items = g.OrderBy(Function(x) x.Systime).ThenBy(Function(x) x.ID).ToList()
        }).ToList()
    End Function

    ''' <summary>
    ''' Runs the synchronous chain on the thread pool with no cancellation; any exception surfaces
    ''' at the Await.
    ''' </summary>
    Public Async Function ReadQuickReportDashboardAsync(ByVal fromDate As Date, ByVal toDate As Date) As Task(Of Quick_Report_Dashboard)
        Return Await Task.Run(Function() ReadQuickReportDashboard(fromDate, toDate))
    End Function

    Public Async Function ReadLogMainAsync(ByVal fromDate As Date, ByVal toDate As Date) As Task(Of Data_Out)
        Return Await Task.Run(Function() ReadLogMain(fromDate, toDate))
    End Function

    Public Async Function ReadLogMainJsonAsync(ByVal fromDate As Date, ByVal toDate As Date) As Task(Of String)
        ' Serialises the raw server response, not the parsed reports.
        Dim dataOut As Data_Out = Await ReadLogMainAsync(fromDate, toDate)
        Return JsonConvert.SerializeObject(dataOut, Formatting.Indented)
    End Function

    Public Async Function ReadQuickReportsAsync(ByVal fromDate As Date, ByVal toDate As Date) As Task(Of List(Of Quick_Report))
        Return Await Task.Run(Function() ReadQuickReports(fromDate, toDate))
    End Function

    ''' <summary>
    ''' The table data is turned into text with ToString and parsed as a JSON array of Quick_Report.
    ''' Blank text, the literal "null" or a null parse result all give an empty list, while
    ''' malformed JSON throws from Json.NET.
    ''' </summary>
    Private Shared Function DeserializeQuickReports(ByVal table As Table_Result) As List(Of Quick_Report)
        If table Is Nothing OrElse table.Data Is Nothing Then Return New List(Of Quick_Report)

        Dim json As String = table.Data.ToString()
        If String.IsNullOrWhiteSpace(json) OrElse json = "null" Then Return New List(Of Quick_Report)

        Return If(JsonConvert.DeserializeObject(Of List(Of Quick_Report))(json), New List(Of Quick_Report))
    End Function

    ''' <summary>
    ''' Percentage is each entry's absolute amount relative to the largest absolute amount, rounded
    ''' to two decimals. With amounts 200, -50 and 100 the result is 100, 25 and 50. If every amount
    ''' is zero, every entry gets 0. The same list is modified in place and returned.
    ''' </summary>
    Private Shared Function BuildGroupSummary(ByVal items As List(Of Quick_Report_Group_Summary)) As List(Of Quick_Report_Group_Summary)
        Dim maxAmount As Decimal = If(items.Count = 0, 0D, items.Max(Function(x) Math.Abs(x.Amount)))

        For Each item In items
            If maxAmount <= 0D Then
                item.Percentage = 0D
            Else
                item.Percentage = Math.Round((Math.Abs(item.Amount) / maxAmount) * 100D, 2)
            End If
        Next

        Return items
    End Function

    ''' <summary>
    ''' A substring match, so a type such as "ticket deleted" counts as deleted.
    ''' </summary>
    Private Shared Function IsDeleted(ByVal typeName As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(typeName) AndAlso typeName.IndexOf("deleted", StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    Private Shared Function IsType(ByVal typeName As String, ByVal expected As String) As Boolean
        Return String.Equals(typeName, expected, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function SafeDecimal(ByVal value As Decimal?) As Decimal
        Return If(value.HasValue, value.Value, 0D)
    End Function

    ''' <summary>
    ''' Non-numeric values still throw from Convert.ToDecimal.
    ''' </summary>
    Private Shared Function SafeObjectDecimal(ByVal value As Object) As Decimal
        If value Is Nothing OrElse value Is DBNull.Value Then Return 0D
        Return Convert.ToDecimal(value)
    End Function

    ''' <summary>
    ''' Each item adds up to two components. The ticket part is keyed by its Tax rate (null becomes
    ''' 0) and uses Amount and TicketTaxAmount; the service part always goes under rate 18. One item
    ''' can therefore be counted in two buckets.
    ''' </summary>
    Private Shared Function BuildTaxTypeSummary(ByVal items As IEnumerable(Of Quick_Report)) As List(Of Quick_Report_Group_Summary)
        Dim summaries As New Dictionary(Of Decimal, Quick_Report_Group_Summary)

        For Each item In items
            AddTaxComponent(summaries, SafeDecimal(item.Tax), item.Amount, item.TicketTaxAmount, item)
            AddTaxComponent(summaries, 18D, item.Service, item.ServiceTaxAmount, item)
        Next

        Return summaries.Values.Where(Function(x) x.Count > 0 OrElse x.Amount <> 0D OrElse x.Tax <> 0D).Select(Function(x)
                                                                                                                  ' The stored rate text is read back with Val and
                                                                                                                  ' shown with no decimals plus a percent sign, so
                                                                                                                  ' rate 18 becomes "18%".
                                                                                                                  x.Label = String.Format("{0:N0}%", Val(x.Label))
                                                                                                                  Return x
                                                                                                              End Function).ToList()
    End Function

    ''' <summary>
    ''' Buckets are keyed by the absolute Service value itself. With Service values 50, 50 and 100
    ''' you get "50 ден." with count 2 and "100 ден." with count 1. A deleted item with Service 50
    ''' subtracts 50 from the "50" bucket.
    ''' </summary>
    Private Shared Function BuildServiceTypeSummary(ByVal items As IEnumerable(Of Quick_Report)) As List(Of Quick_Report_Group_Summary)
        Dim summaries As New Dictionary(Of Decimal, Quick_Report_Group_Summary)

        For Each item In items
            Dim amount As Decimal = NormalizeComponent(item, item.Service)
            Dim tax As Decimal = NormalizeComponent(item, item.ServiceTaxAmount)

            ' Rows with no service amount or tax are skipped. The key uses the absolute value, so
            ' a negative stored service lands in the same bucket as its positive counterpart.
            If amount = 0D AndAlso tax = 0D Then Continue For

            Dim key As Decimal = Math.Abs(SafeDecimal(item.Service))
            If key <= 0D Then Continue For
            If Not summaries.ContainsKey(key) Then
                summaries(key) = New Quick_Report_Group_Summary With {
                    .Label = key.ToString("N0"),
                    .Count = 0,
                    .Amount = 0D,
                    .Tax = 0D
                }
            End If

            summaries(key).Count += 1
            summaries(key).Amount += amount
            summaries(key).Tax += tax
        Next

        Return summaries.Values.Where(Function(x) x.Count > 0 OrElse x.Amount <> 0D OrElse x.Tax <> 0D).Select(Function(x)
                                                                                                                  x.Label = String.Format("{0} ден.", x.Label)
                                                                                                                  Return x
                                                                                                              End Function).ToList()
    End Function

    ''' <summary>
    ''' Creates the rate's bucket the first time it is needed. Components whose amount and tax are
    ''' both zero are skipped, so they do not inflate Count.
    ''' </summary>
    Private Shared Sub AddTaxComponent(ByVal summaries As Dictionary(Of Decimal, Quick_Report_Group_Summary), ByVal rate As Decimal, ByVal totalAmount As Decimal?, ByVal taxAmount As Decimal, ByVal item As Quick_Report)
        Dim amount As Decimal = NormalizeComponent(item, totalAmount)
        Dim tax As Decimal = NormalizeComponent(item, taxAmount)

        If amount = 0D AndAlso tax = 0D Then Return
        If Not summaries.ContainsKey(rate) Then
            summaries(rate) = New Quick_Report_Group_Summary With {
                .Label = rate.ToString(),
                .Count = 0,
                .Amount = 0D,
                .Tax = 0D
            }
        End If

        summaries(rate).Count += 1
        summaries(rate).Amount += amount
        summaries(rate).Tax += tax
    End Sub

    ''' <summary>
    ''' Treats a null value as 0 before applying the deleted-sign rule.
    ''' </summary>
    Private Shared Function NormalizeComponent(ByVal item As Quick_Report, ByVal value As Decimal?) As Decimal
        Return NormalizeComponent(item, SafeDecimal(value))
    End Function

    ''' <summary>
    ''' Positive values on deleted rows are flipped negative so that they subtract from the totals.
    ''' Values that are already negative are left as they are, so -30 stays -30. A null item returns
    ''' the value unchanged.
    ''' </summary>
    Private Shared Function NormalizeComponent(ByVal item As Quick_Report, ByVal value As Decimal) As Decimal
        If item Is Nothing Then Return value
        If IsDeleted(item.Type) AndAlso value > 0D Then Return -value
        Return value
    End Function

End Class
