' Represents one company's profile and settings and carries out its database work. That work runs
' either as direct MySQL commands (GetRecords, RunQuery) or as Data_In requests sent through
' Zallavex_Module.Get_Data. Per-company tables are named from Prefix plus an optional year suffix.
' A failure that reports a missing table is recovered by Solved_Exception, which parses the name,
' asks the server to create the table and its items table, and lets the caller retry. Key/value
' settings live in my_settings, and LoadSystemSettings copies System_Settings entries onto
' properties. Document methods build New_Invoice_Data requests, and LOT-aware paths check article
' flags and user roles before sending.
Imports TranslateX
Imports MySql.Data.MySqlClient
Imports System.Globalization
''' <summary>
''' Two constructors give two ways to load. One adopts an existing User_Connection and rereads its
''' settings. The other builds an internal company under an Accountant, whose connection is then
''' preferred for direct SQL, table creation and, for internal companies, settings.
''' </summary>
Public Class Company
    Public Property Parent_Connection As User_Connection
    Public Property ID As Integer
    ''' <summary>
    ''' Created together with the object. The internal-company constructor sets XX and IsInternal,
    ''' and Settings_Connection checks IsInternal to decide whose database holds internal settings.
    ''' </summary>
    Public Property Login_Type As New Login_Info
    Public Property Internal_ID As Integer
    Public Property Short_Name As String
    Public Property Whole_Name As String
    Public Property GUID As String
    Public Property Server_Address As String
    Public Property Database As String
    Public Property Local_IP As String
    Public Property Zallavex As String
    ''' <summary>
    ''' Set only by the internal-company constructor, from ID padded to seven digits: ID 42 gives
    ''' "zz_0000042_". Every per-company table name starts with it, and ExtractBaseTableName strips
    ''' this 11-character shape back off.
    ''' </summary>
    Public Property Prefix As String
    ''' <summary>
    ''' When True, warrant table names end in "_" and the year, so each year has its own pair of
    ''' warrant tables. When False, all years share one pair, and years are separated only by date
    ''' conditions.
    ''' </summary>
    Public Property Use_Warrant_Year_Suffix As Boolean
    Public Property Clients As Clients
    Public Property VATNumber As String
    Public Property Address As String
    Public Property City As String
    Public Property Country As String
    Public Property Phone As String
    Public Property EMail As String
    Public Property Description As String
    Public Property Website As String
    Public Property Image_Data As String
    Public Property Description0 As String
    Public Property Staff As Staff
    Public Property Expire_Date As Date?
    Public Property Connection_Type As Short?
    Public Property System_Settings As System_Settings
    Public Property Predominant_Activity As String
    Public Property Predominant_Activity_Number As String
    Public Property Headquarters As String
    Public Property Number As String
    Public Property Inhabited_Place As String
    Public Property Base As String
    Public Property Auto_Show_Last_5 As Boolean
    Public Property Accountant_Plan As Accountant_Plan
    Public Property Warrants As Warrants
    Public Property Bank_Accounts As Bank_Accounts
    Public Property Articles As Articles
    Public Property ArticlesGroups As ArticlesGroups
    Public Property Warehouses As Warehouses
    Public Property Fixed_Assets As Fixed_Assets
    Public Property Residents As Residents
    Public Property Postal_Code As String
    Public Property Act_of_Incorporation As String
    Public Property Act_of_Incorporation_Date As Date
    Public Property Business_Number As String
    Public Property Date_Of_Establishment As Date
    Public Property Organizational_Form As String
    Public Property Basic_Capital As Integer
    Public Property PID As String
    Public Property Tax_Number As String
    Public Property Slogan_1 As String
    Public Property Slogan_2 As String
    Public Property Tax_Obligated As Boolean
    Public Property Warehouse_Type As Integer
    Public Property Type_of_Obligation As Integer
    Public Property Type_of_Obligator_for_Settlement As Integer
    Public Property SifraVidObvrska As String
    Public Property SifraVidObvrznik As String
    Public Property Telephone_Calling_Number As String
    Public Property Fax As String
    Public Property Salary_Type As Integer
    Public Property Municipality_Designation As String
    Public Property Title As String
    Public Property Disable_Gray As String
    Public Property Official_Link As String
    Public Property Status As String
    Public Property Contact As String
    Public Property Contact_Phone As String
    Public Property Country_Code As CountryCode
    ''' <summary>
    ''' Number of days Sale adds to the document date to get the invoice expiry date; loaded from
    ''' the invoice_expire_days setting.
    ''' </summary>
    Public Property Invoice_Expire_Days As Integer
    Public Property Map_W As Decimal
    Public Property Map_E As Decimal
    Public Property Web_Site As String
    Public Property Allow_Users_To_Check_Cash As Boolean
    Public Property Use_Strict As Boolean
    Public Property Allow_Minus_Quantity As Boolean
    Public Property Plan_Type As Account_Plan_Type
    Public Property SourceType As DataSourceType
    Public Property Use_Foreign_Currencies As Boolean
    Public Property Is_Default_Fiscal As Boolean
    Public Property Have_Production As Boolean
    Public Property Confirmed As Boolean
    ''' <summary>
    ''' Chooses which account plan the warrant-item queries search for account numbers. The
    ''' Accountant value uses ParentAccountent's plan; any other value uses this company's
    ''' Accountant_Plan.
    ''' </summary>
    Public Property Konten_Plan_Source As Konten_Plan_Source
    Public Property Accountent_Connected As Boolean
    Public Property Warrant_Locked_Ignore As Boolean
    Public Property Articles_Public_Server As String
    Public Property Zaverki As Boolean
    Public Property Student As Boolean
    Public Property Invalid As Boolean
    Public Property Strict_Prices As Boolean
    Public Property Same_Day_Returning As Boolean
    Public Property Default_Bus_Type
    Public Property Ticket_Type As Integer
    Public Property Biletar_Can_Add_Buss As Boolean
    Public Property Max_Days_In_Advance As Int16
    Public Property FiscalPort As String
    Public Property Disable_Fiscal As Boolean
    Public Property Disable_Invoice As Boolean
    Public Property Currencies As Currencies
    ''' <summary>
    ''' When set, its Parent_Connection is used instead of this company's own for direct SQL, table
    ''' creation and new plan accounts. It is also used for settings when the company is internal.
    ''' </summary>
    Public ParentAccountent As Accountant
    Public Property MPIN_Calculation As MpinCalculation
    Public Settings As System_Settings

    ''' <summary>
    ''' Result of GetItemsTableName. Both names stay empty when the header table has no known items
    ''' table, which tells SolveTable to create only the header.
    ''' </summary>
    Public Class ItemsTableInfo
        Public Property TargetItemsTable As String = ""
        Public Property SourceItemsTable As String = ""
    End Class

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Adopts an existing connection and points it back at this company before anything reads from
    ''' it. System_Settings must be read before LoadSystemSettings, which only walks its List. ID is
    ''' still 0 here, so only unsuffixed setting keys are matched. Prefix is left unassigned, so it
    ''' adds nothing to concatenated table names.
    ''' </summary>
    Public Sub New(Accountant As Accountant, Connection As User_Connection)
        ParentAccountent = Accountant
        Parent_Connection = Connection
        Parent_Connection.Company = Me
        System_Settings = New System_Settings(Parent_Connection)
        System_Settings.Read()
        Database = Connection.Database
        LoadSystemSettings()
    End Sub

    ''' <summary>
    ''' Builds an internal company for an accountant. It shares the given System_Settings rather
    ''' than rereading them, and gives the company its own User_Connection whose Internal_ID is
    ''' InternalID and whose Company is this object.
    ''' </summary>
    Public Sub New(Accountant As Accountant, Settings As System_Settings, InternalID As Integer, Row_ID As Integer)

        ParentAccountent = Accountant

        With Accountant.Parent_Connection
            Parent_Connection = New User_Connection With {
            .ID = .ID,
            .Internal_ID = InternalID,
            .Company_Row_ID = .Company_Row_ID,
            .Company_ID = .Company_ID,
            .Company = Me,
            .User = .User,
            .Connection_Type = .Connection_Type,
            .Database = .Database,
            .Server_Address = .Server_Address,
            .User_ID = .User_ID,
            .Address = .Address,
            .Archived = .Archived,
            .City = .City
            }
        End With

        System_Settings = Settings
        Me.Internal_ID = InternalID
        ' ID must be assigned before LoadSystemSettings, because when ID is above zero the keys it
        ' matches carry " / " and this ID. With Row_ID 42, only keys such as "city / 42" are read.
        Me.ID = Row_ID
        Database = Accountant.Parent_Connection.Database
        LoadSystemSettings()
        Login_Type.XX = Me
        Login_Type.IsInternal = True
        ' Built from ID (the Row_ID), not from Internal_ID. The "0000000" format zero-pads to
        ' seven digits, so Row_ID 42 gives "zz_0000042_".
        Prefix = "zz_" & ID.ToString("0000000") & "_"
    End Sub

    ''' <summary>
    ''' Prefix "zz_0000042_" with the suffix on and year 2030 gives "zz_0000042_warrants_2030"; with
    ''' the suffix off it gives "zz_0000042_warrants". The invariant culture keeps the year in plain
    ''' digits.
    ''' </summary>
    Public Function Warrant_Table(year As Integer) As String
        Return Prefix & "warrants" & If(Use_Warrant_Year_Suffix, "_" & year.ToString(CultureInfo.InvariantCulture), "")
    End Function

    ''' <summary>
    ''' Follows the same prefix and suffix rule as Warrant_Table, so both tables for a warrant year
    ''' resolve to a matching pair.
    ''' </summary>
    Public Function Warrant_Items_Table(year As Integer) As String
        Return Prefix & "warrant_items" & If(Use_Warrant_Year_Suffix, "_" & year.ToString(CultureInfo.InvariantCulture), "")
    End Function

    ''' <summary>
    ''' Runs a SELECT over a new direct connection and returns the filled table; blank SQL returns
    ''' Nothing. If the query fails because a table is missing and Solved_Exception creates it, the
    ''' query runs once more, and the Solved flag stops a second recovery. Any other failure, or a
    ''' second one, is caught and Nothing is returned, so callers see Nothing both for blank SQL and
    ''' for errors.
    ''' </summary>
    Public Function GetRecords(SQL As String) As DataTable
        If SQL = "" Then Return Nothing
        Dim Solved As Boolean = False
Retry:
        Try
            Dim Table As New DataTable
            Using MyConnection As New MySqlConnection(BuildDirectConnectionString())
                ' The data adapter opens and closes the connection itself during Fill, so no
                ' explicit Open is needed here.
                Using Adapter As New MySqlDataAdapter(SQL, MyConnection)
                    Adapter.Fill(Table)
                End Using
            End Using
            Return Table
        Catch ex As Exception
            If Not Solved AndAlso Solved_Exception(ex) Then
                Solved = True
                GoTo Retry
            End If
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Executes a non-query statement over a direct connection built with the optional server and
    ''' database overrides; blank or whitespace SQL does nothing. A missing-table failure is
    ''' recovered once, as in GetRecords. Other exceptions are caught and the method returns
    ''' normally, so statements issued through it report no failure to callers.
    ''' </summary>
    Public Sub RunQuery(ByVal SQL As String, Optional FixServer As String = "", Optional FixDatabase As String = "")
        If String.IsNullOrWhiteSpace(SQL) Then Return
        Dim Solved As Boolean = False
DoAgain:
        Try
            Using MyConnection As New MySqlConnection(BuildDirectConnectionString(FixServer, FixDatabase))
                ' Unlike the adapter in GetRecords, a command needs its connection opened
                ' explicitly.
                MyConnection.Open()
                Using Command As New MySqlCommand(SQL, MyConnection)
                    Command.ExecuteNonQuery()
                End Using
            End Using
        Catch ex As Exception
            If Not Solved AndAlso Solved_Exception(ex) Then
                Solved = True
                GoTo DoAgain
            End If
        End Try
    End Sub

    ''' <summary>
    ''' The accountant's connection takes priority over the company's own. A forced local connection
    ''' string from Zallavex_Module wins over everything, including fixServer. fixServer is used only
    ''' when it is non-blank and does not parse as a Boolean such as "True" or "False".
    ''' </summary>
    Private Function BuildDirectConnectionString(Optional fixServer As String = "", Optional fixDatabase As String = "") As String
        Dim sourceConnection As User_Connection = Parent_Connection
        If ParentAccountent?.Parent_Connection IsNot Nothing Then
            sourceConnection = ParentAccountent.Parent_Connection
        End If

        If sourceConnection Is Nothing Then Throw New InvalidOperationException("Нема активна конекција со база на податоци.")

        ' The forced-string lookup receives the effective database: a non-blank override, trimmed,
        ' or else the source connection's Database. A result of Nothing means no forced string
        ' applies, and the builder path below runs.
        Dim forcedConnectionString = Zallavex_Module.GetForcedLocalDatabaseConnectionString(If(String.IsNullOrWhiteSpace(fixDatabase), sourceConnection.Database, fixDatabase.Trim))
        If forcedConnectionString IsNot Nothing Then Return forcedConnectionString

        Dim Builder As New MySqlConnectionStringBuilder(sourceConnection(False))
        If Not String.IsNullOrWhiteSpace(fixServer) AndAlso Not Boolean.TryParse(fixServer, Nothing) Then Builder.Server = fixServer.Trim
        ' A database override replaces whatever the base string names. Otherwise the connection's
        ' Database only fills in a base string that names no database.
        If Not String.IsNullOrWhiteSpace(fixDatabase) Then
            Builder.Database = fixDatabase.Trim
        ElseIf String.IsNullOrWhiteSpace(Builder.Database) AndAlso Not String.IsNullOrWhiteSpace(sourceConnection.Database) Then
            Builder.Database = sourceConnection.Database
        End If
        Return Builder.ConnectionString
    End Function

    ''' <summary>
    ''' Recognises a missing-table error by the words "Table" and "doesn't exist" in the message, as
    ''' in "Table 'shop.sales_2030' doesn't exist". It returns True only when SolveTable reports the
    ''' table created, and every caller treats that as permission to repeat its operation. Any other
    ''' message, or a name that cannot be extracted, returns False. The "Table" check here is
    ''' case-sensitive, while the extraction search is not.
    ''' </summary>
    Public Function Solved_Exception(Ex As Exception) As Boolean
        If Ex.Message.Contains("Table") AndAlso Ex.Message.Contains("doesn't exist") Then
            Dim Table As String = ExtractMissingTableName(Ex.Message)
            If Table <> "" Then
                If SolveTable(Table) Then
                    Return True
                End If
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Pulls the quoted name out of the message. For "Table 'shop.zz_0000042_sales_2030' doesn't
    ''' exist", the search lands just after "Table '" and reads up to the next quote, giving
    ''' "shop.zz_0000042_sales_2030".
    ''' </summary>
    Private Function ExtractMissingTableName(message As String) As String
        If String.IsNullOrWhiteSpace(message) Then Return ""

        Dim TableIndex = message.IndexOf("Table '", StringComparison.OrdinalIgnoreCase)
        If TableIndex >= 0 Then
            TableIndex += "Table '".Length
            Dim EndIndex = message.IndexOf("'"c, TableIndex)
            If EndIndex > TableIndex Then
                Return message.Substring(TableIndex, EndIndex - TableIndex)
            End If
        End If

        ' Used when no "Table '" marker with a later closing quote is found. It removes the known
        ' error prefixes, cuts at "' doesn't exist" and at any "| SQL:" tail, then trims spaces
        ' and quotes: "Error 1146: zz_x' doesn't exist" becomes "zz_x".
        Dim Table As String = message.Replace("Database error: ", "").Replace("Error 1146: ", "")
        Dim NameEnd = Table.IndexOf("' doesn't exist", StringComparison.OrdinalIgnoreCase)
        If NameEnd > 0 Then Table = Table.Substring(0, NameEnd)
        Dim SqlIndex = Table.IndexOf("| SQL:", StringComparison.OrdinalIgnoreCase)
        If SqlIndex > 0 Then Table = Table.Substring(0, SqlIndex)
        Return Table.Trim().Trim("'"c)
    End Function

    ''' <summary>
    ''' Creates a missing table by sending Create_Table requests to the server, plus its items table
    ''' when one is mapped. Unlike BuildDirectConnectionString, a set ParentAccountent always
    ''' supplies the connection here; if that connection is Nothing, the method returns False. A
    ''' connection without a User also returns False. The header result is checked first, and when
    ''' an items table is involved, the items request's result decides the return value.
    ''' </summary>
    Public Function SolveTable(Source As String) As Boolean

        Dim sourceConnection As User_Connection = If(ParentAccountent IsNot Nothing, ParentAccountent.Parent_Connection, Parent_Connection)
        If sourceConnection Is Nothing Then Return False

        Dim BaseName As String = ""
        Dim Source_Table As String = ""
        Dim Target_Table As String = ""
        Dim Target_Items_Table As String = ""
        Dim Source_Items_Table As String = ""
        ' Fills every name output in one pass; ParseTableName has a worked example.
        ParseTableName(Source, BaseName, Source_Table, Target_Table, Target_Items_Table, Source_Items_Table)

        ' ParseTableName already falls back to Me.Database, so the connection's own Database
        ' applies only when both are blank.
        Dim TargetDatabase As String = If(String.IsNullOrWhiteSpace(BaseName), sourceConnection.Database, BaseName)
        Dim MyUser As User = sourceConnection.User
        If MyUser Is Nothing Then Return False

        Dim MyData As New Create_Table_Data With {
            .Database = TargetDatabase,
            .Source_Table = Source_Table,
            .Target_Table = Target_Table
        }

        ' The request goes to the source connection's server address, with TargetDatabase naming
        ' the database in which Target_Table is made from Source_Table.
        Dim Out = Zallavex_Module.Get_Data(New Data_In(MyUser, Operation_Type.Create_Table) With {
            .Create_Table_Data = MyData
        }, sourceConnection.Server_Address)

        If Not Out.Success Then Return False

        ' Only tables whose base name appears in GetItemsTableName's map get a paired items table.
        ' Names such as warrants or offers do not, so their items tables are created when their
        ' own missing-table error arrives.
        If Target_Items_Table <> "" AndAlso Source_Items_Table <> "" Then
            Dim MyData_Items As New Create_Table_Data With {
                .Database = TargetDatabase,
                .Source_Table = Source_Items_Table,
                .Target_Table = Target_Items_Table
            }

            Dim Out_Items = Zallavex_Module.Get_Data(New Data_In(MyUser, Operation_Type.Create_Table) With {
                .Create_Table_Data = MyData_Items
            }, sourceConnection.Server_Address)

            ' Records the header table's name as an internal setting with value "1"; the Integer
            ' converts to text. Only tables created together with an items pair are recorded. The
            ' call goes through Settings_Connection and can throw, in which case the exception
            ' leaves Solved_Exception.
            Save_Internal_Settings(Target_Table, 1)

            Return Out_Items.Success
        End If
        Return Out.Success

    End Function
    ''' <summary>
    ''' Splits "database.table" and derives the base and items names.
    ''' "shop.zz_0000042_outgoing_invoices_2030" yields baseName "shop", targetTable
    ''' "zz_0000042_outgoing_invoices_2030", sourceTable "outgoing_invoices", targetItemsTable
    ''' "zz_0000042_outgoing_invoice_items_2030" and sourceItemsTable "outgoing_invoice_items".
    ''' </summary>
    Public Sub ParseTableName(source As String, ByRef baseName As String, ByRef sourceTable As String, ByRef targetTable As String, ByRef targetItemsTable As String, Optional ByRef sourceItemsTable As String = Nothing)

        ' Разбиј го табеларниот назив на базата и табелата
        Dim parts As New List(Of String)
        parts.AddRange(source.Split(CChar(".")))

        ' Only exactly two parts count as database and table. A name with no dot, or with more
        ' than one, is taken whole as the table and paired with this company's Database.
        If parts.Count = 2 Then
            baseName = parts(0)
            targetTable = parts(1)
        Else
            baseName = Me.Database
            targetTable = source
        End If

        ' Наоѓаме ја изворната табела и типот на трансакција (фактура, цркажница, итн.)
        sourceTable = ExtractBaseTableName(targetTable)
        Dim ItemsTable = GetItemsTableName(targetTable, sourceTable)
        targetItemsTable = ItemsTable.TargetItemsTable
        sourceItemsTable = ItemsTable.SourceItemsTable
    End Sub

    ''' <summary>
    ''' Looks up the exact base name in a fixed map, so at most one key can match. The items name is
    ''' made by replacing the base name inside tablePart, which carries the prefix and suffixes
    ''' over: "zz_0000042_sales_2030" with base "sales" gives "zz_0000042_sale_items_2030". Replace
    ''' changes every occurrence, not only the first. No match leaves both names empty.
    ''' </summary>
    Public Function GetItemsTableName(tablePart As String, baseTableName As String) As ItemsTableInfo
        Dim result As New ItemsTableInfo()

        ' Мапирање на различни трансакции кон соодветната табела со ставки
        Dim baseToTargetItemsTable As New Dictionary(Of String, String) From {
            {"outgoing_invoices", "outgoing_invoice_items"},
            {"incoming_invoices", "incoming_invoice_items"},
            {"sales", "sale_items"},
            {"purchases", "purchase_items"},
            {"credit_notes", "credit_note_items"},
            {"debit_notes", "debit_note_items"},
            {"quotations", "quotation_items"},
            {"orders", "order_items"},
            {"delivery_notes", "delivery_note_items"},
            {"stock_movements", "stock_movement_items"},
            {"inventory_counts", "inventory_count_items"},
            {"bank_statements", "bank_statement_items"}
        }

        For Each kvp As KeyValuePair(Of String, String) In baseToTargetItemsTable
            If baseTableName = kvp.Key Then
                result.TargetItemsTable = tablePart.Replace(baseTableName, kvp.Value)
                result.SourceItemsTable = kvp.Value
                Exit For
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Reduces a generated table name to its template name by peeling off parts in order. It
    ''' removes the company prefix, then a five-character "_" plus four digits, then a "_yyyy_mm"
    ''' month suffix, then a bare four-digit year, and finally any "_advance", "_proform" or
    ''' "_cash". For example, "zz_0000042_sales_cash_2030" loses the prefix, then "_2030", then
    ''' "_cash", ending as "sales".
    ''' </summary>
    Public Function ExtractBaseTableName(tableName As String) As String
        ' Ова е помошна функција која ќе ги излачи важните делови од називот на табелата
        Dim baseTableName As String = tableName
        Dim working As String = tableName

        ' Strip database/company prefix if present
        If working.StartsWith("zz_") AndAlso working.Length >= 11 AndAlso IsNumeric(working.Substring(3, 7)) AndAlso working.Length > 11 AndAlso working(10) = "_"c Then
            working = working.Substring(11)
        End If

        ' Strip internal suffixes so SolveTable can re-parse the generated table name.
        If working.Length >= 5 Then
            ' Any "_" followed by four numeric characters is removed here, which also catches the
            ' year suffix: "outgoing_invoices_2030" becomes "outgoing_invoices" at this step.
            Dim recurrenceSuffix As String = working.Substring(working.Length - 5)
            If recurrenceSuffix.StartsWith("_") AndAlso IsNumeric(recurrenceSuffix.Substring(1)) Then
                working = working.Substring(0, working.Length - 5)
            End If
        End If

        If working.Length >= 8 Then
            ' Handles names ending in a year and month. In "sales_2030_07" the last eight
            ' characters are "_2030_07"; the year and month are numeric and 07 lies within 1 to
            ' 12, so "sales" remains. A month such as 13 leaves the name unchanged.
            Dim monthSuffix As String = working.Substring(working.Length - 8)
            If monthSuffix.StartsWith("_") AndAlso monthSuffix.Length >= 8 Then
                Dim yearPart As String = monthSuffix.Substring(1, 4)
                Dim separatorPart As String = monthSuffix.Substring(5, 1)
                Dim monthPart As String = monthSuffix.Substring(6, 2)
                If IsNumeric(yearPart) AndAlso separatorPart = "_" AndAlso IsNumeric(monthPart) Then
                    Dim monthNumber As Integer = CInt(monthPart)
                    If monthNumber >= 1 AndAlso monthNumber <= 12 Then
                        working = working.Substring(0, working.Length - 8)
                    End If
                End If
            End If
        End If

        ' Catches a year attached without an underscore, as in "sales2030". Only 1900 to 2100
        ' counts as a year, so a trailing "0005" stays.
        If working.Length >= 4 Then
            Dim yearSuffix As String = working.Substring(working.Length - 4)
            If IsNumeric(yearSuffix) Then
                Dim yearNumber As Integer = CInt(yearSuffix)
                If yearNumber >= 1900 AndAlso yearNumber <= 2100 Then working = working.Substring(0, working.Length - 4)
            End If
        End If

        ' These markers are removed wherever they occur in the name, not only at its end.
        working = working.Replace("_advance", "").Replace("_proform", "").Replace("_cash", "")
        baseTableName = working

        Return baseTableName
    End Function
    ''' <summary>
    ''' Sends a Delete request for the listed tables on this company's own connection, choosing rows
    ''' by ID or UID (either may be Nothing). Only the request's Success flag is returned, and no
    ''' missing-table recovery is attempted.
    ''' </summary>
    Public Function Delete_Row(Tables As List(Of String), ID As Integer?, UID As Integer?) As Boolean
        Dim MyData As New Delete_Data With {
            .Database = Parent_Connection.Database,
            .Tables = Tables,
            .ID = ID,
            .UID = UID
        }
        Dim Out = Zallavex_Module.Get_Data(New Data_In(Parent_Connection.User, Operation_Type.Delete) With {.Delete_Data = MyData}, Parent_Connection.Server_Address)
        Return Out.Success
    End Function

    ''' <summary>
    ''' Sends one Update request that sets Columns on the rows chosen by ID or UID in each listed
    ''' table. The whole Data_Out is returned so callers can read its Message. Tables are used
    ''' exactly as named; no prefix is added.
    ''' </summary>
    Public Function Update_Tables(Tables As List(Of String), ID As Integer?, UID As Integer?, Columns As List(Of Insert_Pair)) As Data_Out
        Dim MyData As New Update_Data With {
            .Database = Parent_Connection.Database,
            .Tables = Tables,
            .ID = ID,
            .UID = UID,
            .Columns = Columns
        }

        Return Zallavex_Module.Get_Data(New Data_In(Parent_Connection.User, Operation_Type.Update) With {.Update_Data = MyData}, Parent_Connection.Server_Address)
    End Function

    ''' <summary>
    ''' Renumbers a warrant by UID in both its header and items tables. Checks run in order: a
    ''' non-positive UID or new number fails, and an unchanged number succeeds without contacting
    ''' the server. Year 0 or less means the current year, which matters only when
    ''' Use_Warrant_Year_Suffix selects per-year tables, so renumbering a warrant from an earlier
    ''' year needs its Year.
    ''' </summary>
    Public Function Change_Warrant_Number(UID As Integer, OldNumber As Integer, NewNumber As Integer, Optional Year As Integer = 0) As Data_Out
        If UID <= 0 Then Return New Data_Out() With {.Success = False, .Message = "Invalid warrant UID."}

        If NewNumber <= 0 Then Return New Data_Out() With {.Success = False, .Message = "Invalid warrant number."}

        If OldNumber = NewNumber Then Return New Data_Out() With {.Success = True, .Message = "Warrant number is unchanged."}

        Dim Columns As New List(Of Insert_Pair) From {New Insert_Pair("number", NewNumber)}
        If Year <= 0 Then Year = Date.Today.Year
        Return Update_Tables(New List(Of String) From {Warrant_Table(Year), Warrant_Items_Table(Year)}, Nothing, UID, Columns)
    End Function

    ''' <summary>
    ''' Moves a warrant to a new date in both tables, matching rows by UID. Dates before year 1900
    ''' fail. The year may not change, because per-year tables are chosen from OldDate.Year and the
    ''' rows would stay in that year's table. Equal calendar days succeed without an update,
    ''' ignoring time of day.
    ''' </summary>
    Public Function Change_Warrant_Date(UID As Integer, OldDate As Date, NewDate As Date) As Data_Out
        If UID <= 0 Then Return New Data_Out() With {.Success = False, .Message = "Invalid warrant UID."}

        If NewDate.Year < 1900 Then Return New Data_Out() With {.Success = False, .Message = "Invalid warrant date."}

        If OldDate.Year <> NewDate.Year Then Return New Data_Out() With {.Success = False, .Message = "Датумот мора да остане во истата година."}

        If OldDate.Date = NewDate.Date Then Return New Data_Out() With {.Success = True, .Message = "Warrant date is unchanged."}

        Dim Columns As New List(Of Insert_Pair) From {New Insert_Pair("warrant_date", DateToSql(NewDate))}
        Return Update_Tables(New List(Of String) From {Warrant_Table(OldDate.Year), Warrant_Items_Table(OldDate.Year)}, Nothing, UID, Columns)
    End Function

    ''' <summary>
    ''' Returns the next warrant number for a year without reserving it. A positive integer stored
    ''' in my_settings under WarrantOrdinalNumberKey takes precedence. Otherwise the result is one
    ''' past the highest number in that year's warrants: a year whose highest is 57 yields 58, and
    ''' an empty year yields 1. Years outside 1900 to 2100 throw.
    ''' </summary>
    Public Function Get_Warrant_Next_Ordinal_Number(year As Integer) As Integer
        If year < 1900 OrElse year > 2100 Then
            Throw New ArgumentOutOfRangeException(NameOf(year))
        End If

        Dim SavedValue = Parent_Connection.Get_Records("my_settings", $"`key0` = '{EscapeSql(WarrantOrdinalNumberKey(year))}'", "", "1")
        If Not String.IsNullOrWhiteSpace(SavedValue) Then
            Dim Table = Newtonsoft.Json.JsonConvert.DeserializeObject(Of DataTable)(SavedValue)
            Dim SavedNumber As Integer
            If Table IsNot Nothing AndAlso Table.Rows.Count > 0 AndAlso Integer.TryParse(Table.Rows(0)("value").ToString(), SavedNumber) AndAlso SavedNumber > 0 Then
                Return SavedNumber
            End If
        End If

        Return Get_Max_Warrant_Number(year) + 1
    End Function

    ''' <summary>
    ''' Stores a chosen next number for a year after checking the year range and that the number is
    ''' positive. Any exception from SaveSettings becomes a failed Data_Out instead of propagating.
    ''' </summary>
    Public Function Set_Warrant_Next_Ordinal_Number(year As Integer, nextNumber As Integer) As Data_Out
        If year < 1900 OrElse year > 2100 Then
            Return New Data_Out() With {.Success = False, .Message = "Invalid warrant year."}
        End If
        If nextNumber <= 0 Then
            Return New Data_Out() With {.Success = False, .Message = "Invalid warrant number."}
        End If

        Try
            SaveSettings(WarrantOrdinalNumberKey(year), nextNumber.ToString())
            Return New Data_Out() With {.Success = True, .Message = "Следниот број на налог е променет."}
        Catch ex As Exception
            Return New Data_Out() With {.Success = False, .Message = ex.Message}
        End Try
    End Function

    ''' <summary>
    ''' Resets the current year's stored counter to one past the highest warrant number, for example
    ''' 58 when the highest is 57, and reports errors as a failed Data_Out.
    ''' </summary>
    Public Function Set_Warrant_Next_Ordinal_Number() As Data_Out
        Dim year As Integer = Date.Today.Year
        Try
            Dim nextNumber As Integer = Get_Max_Warrant_Number(year) + 1
            Return Set_Warrant_Next_Ordinal_Number(year, nextNumber)
        Catch ex As Exception
            Return New Data_Out() With {.Success = False, .Message = ex.Message}
        End Try
    End Function

    ''' <summary>
    ''' With Prefix "zz_0000042_" and year 2030 the key is "zz_0000042_2030 / warrant", so counters
    ''' are kept per company and per year.
    ''' </summary>
    Private Function WarrantOrdinalNumberKey(year As Integer) As String
        Return $"{Prefix}{year} / warrant"
    End Function

    ''' <summary>
    ''' Reads the single highest-numbered warrant dated within the calendar year. The date condition
    ''' matters when warrant tables are not year-suffixed and one table holds every year. No rows,
    ''' blank data or a non-integer number all give 0.
    ''' </summary>
    Private Function Get_Max_Warrant_Number(year As Integer) As Integer
        Dim FromDate As String = New Date(year, 1, 1).ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
        Dim ToDate As String = New Date(year, 12, 31).ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
        Dim SearchData = Parent_Connection.Get_Records(Warrant_Table(year), $"`warrant_date` between '{FromDate}' and '{ToDate}'", "`number` desc", "1")

        If String.IsNullOrWhiteSpace(SearchData) Then Return 0

        Dim Table = Newtonsoft.Json.JsonConvert.DeserializeObject(Of DataTable)(SearchData)
        If Table Is Nothing OrElse Table.Rows.Count = 0 Then Return 0

        Dim Result As Integer
        If Integer.TryParse(Table.Rows(0)("number").ToString(), Result) Then Return Result
        Return 0
    End Function

    ''' <summary>
    ''' Doubles single quotes so a value can sit inside a quoted SQL literal: "it's" becomes
    ''' "it''s". Nothing becomes an empty string.
    ''' </summary>
    Private Shared Function EscapeSql(value As String) As String
        Return If(value, "").Replace("'", "''")
    End Function

    ''' <summary>
    ''' True only when the message contains both "Duplicate entry" and "number_UNIQUE", ignoring
    ''' case. Register_Magmat_Incoming uses it to resend after a document-number collision.
    ''' </summary>
    Private Shared Function IsDuplicateDocumentNumberMessage(message As String) As Boolean
        If String.IsNullOrWhiteSpace(message) Then Return False
        Return message.IndexOf("Duplicate entry", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
               message.IndexOf("number_UNIQUE", StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    ''' <summary>
    ''' Passes through to Zallavex_Module.GetNextNumber with this company's connection, handing
    ''' Count on unchanged.
    ''' </summary>
    Public Function Get_Next_Number(Table_Name As String, Optional Count As Integer = 1) As Integer
        Return Zallavex_Module.GetNextNumber(Parent_Connection, Table_Name, Count)
    End Function

    ''' <summary>
    ''' Copies recognised System_Settings entries onto properties. Each key is lower-cased and
    ''' compared with the candidate names, which get " / " and ID appended when ID is above zero.
    ''' With ID 42, "Short_Name / 42" matches and plain "short_name" is ignored, while ID 0 reads
    ''' only unsuffixed keys. Most values convert implicitly to the property's type, so text that
    ''' cannot convert, such as "abc" for a Boolean, throws and stops the loop. Keys that match no
    ''' case are skipped.
    ''' </summary>
    Public Sub LoadSystemSettings()
        For Each S As System_Setting In System_Settings.List
            Select Case S.Key0.ToLower
                ' Either spelling sets GUID. When both exist, the one later in the list wins, as
                ' with every alternative spelling below.
                Case "xnet_guid" & If(ID > 0, " / " & ID, ""), "guid" & If(ID > 0, " / " & ID, "")
                    GUID = S.Value
                Case "base" & If(ID > 0, " / " & ID, "")
                    Base = S.Value
                Case "confirmed" & If(ID > 0, " / " & ID, "")
                    Confirmed = S.Value
                Case "status" & If(ID > 0, " / " & ID, "")
                    Status = S.Value
                Case "short_name" & If(ID > 0, " / " & ID, ""), "short name" & If(ID > 0, " / " & ID, "")
                    Short_Name = S.Value
                Case "full_name" & If(ID > 0, " / " & ID, ""), "full name" & If(ID > 0, " / " & ID, "")
                    Whole_Name = S.Value
                Case "predominant_activity" & If(ID > 0, " / " & ID, ""), "predominant activity" & If(ID > 0, " / " & ID, "")
                    Predominant_Activity = S.Value
                Case "predominant_activity_number" & If(ID > 0, " / " & ID, ""), "predominant activity number" & If(ID > 0, " / " & ID, "")
                    Predominant_Activity_Number = S.Value
                Case "headquarters" & If(ID > 0, " / " & ID, "")
                    Headquarters = S.Value
                Case "city" & If(ID > 0, " / " & ID, "")
                    City = S.Value
                Case "address" & If(ID > 0, " / " & ID, "")
                    Address = S.Value
                Case "number" & If(ID > 0, " / " & ID, "")
                    Number = S.Value
                Case "inhabited_place" & If(ID > 0, " / " & ID, ""), "inhabited place" & If(ID > 0, " / " & ID, "")
                    Inhabited_Place = S.Value
                Case "phone" & If(ID > 0, " / " & ID, "")
                    Phone = S.Value
                Case "postal_code" & If(ID > 0, " / " & ID, ""), "postal code" & If(ID > 0, " / " & ID, "")
                    Postal_Code = S.Value
                Case "email" & If(ID > 0, " / " & ID, "")
                    EMail = S.Value
                Case "auto show last 5" & If(ID > 0, " / " & ID, "")
                    ' Unlike the other flags, only the exact text "1" turns this on; "True" leaves
                    ' it False.
                    Auto_Show_Last_5 = S.Value = "1"
                Case "act_of_incorporation" & If(ID > 0, " / " & ID, ""), "act of incorporation" & If(ID > 0, " / " & ID, "")
                    Act_of_Incorporation = S.Value
                Case "act_of_incorporation_date" & If(ID > 0, " / " & ID, ""), "act of incorporation date" & If(ID > 0, " / " & ID, "")
                    ' Date text is converted using the current culture's rules.
                    Act_of_Incorporation_Date = S.Value
                Case "business_number" & If(ID > 0, " / " & ID, ""), "business number" & If(ID > 0, " / " & ID, "")
                    Business_Number = S.Value
                Case "date_of_establishment" & If(ID > 0, " / " & ID, ""), "date of establishment" & If(ID > 0, " / " & ID, "")
                    Date_Of_Establishment = S.Value
                Case "organizational_form" & If(ID > 0, " / " & ID, ""), "organizational form" & If(ID > 0, " / " & ID, "")
                    Organizational_Form = S.Value
                Case "basic_capital" & If(ID > 0, " / " & ID, ""), "basic capital" & If(ID > 0, " / " & ID, "")
                    Basic_Capital = S.Value
                Case "tax_number" & If(ID > 0, " / " & ID, ""), "tax number" & If(ID > 0, " / " & ID, "")
                    Tax_Number = S.Value
                Case "pid" & If(ID > 0, " / " & ID, "")
                    PID = S.Value
                Case "slogan_1" & If(ID > 0, " / " & ID, ""), "slogan 1" & If(ID > 0, " / " & ID, "")
                    Slogan_1 = S.Value
                Case "slogan_2" & If(ID > 0, " / " & ID, ""), "slogan 2" & If(ID > 0, " / " & ID, "")
                    Slogan_2 = S.Value
                Case "warehouse_type" & If(ID > 0, " / " & ID, ""), "warehouse_type" & If(ID > 0, " / " & ID, "")
                    Warehouse_Type = S.Value
                ' Four spellings feed the same value into both the Integer and the String
                ' property. The Integer assignment runs first, so text that is not an integer
                ' throws before SifraVidObvrska is set.
                Case "type_of_obligation" & If(ID > 0, " / " & ID, ""), "type of obligation" & If(ID > 0, " / " & ID, ""), "sifra_vid_obvrska" & If(ID > 0, " / " & ID, ""), "sifravidobvrska" & If(ID > 0, " / " & ID, "")
                    Type_of_Obligation = S.Value
                    SifraVidObvrska = S.Value
                Case "type_of_obligator_for_settlement" & If(ID > 0, " / " & ID, ""), "type of obligator for settlement" & If(ID > 0, " / " & ID, "") _
                     , "sifra_vid_obvrznik" & If(ID > 0, " / " & ID, ""), "sifravidobvrznik" & If(ID > 0, " / " & ID, "")
                    Type_of_Obligator_for_Settlement = S.Value
                    SifraVidObvrznik = S.Value
                Case "telephone_calling_number" & If(ID > 0, " / " & ID, ""), "telephone calling number" & If(ID > 0, " / " & ID, "")
                    Telephone_Calling_Number = S.Value
                Case "fax" & If(ID > 0, " / " & ID, "")
                    Fax = S.Value
                Case "salary_type" & If(ID > 0, " / " & ID, ""), "salary_type" & If(ID > 0, " / " & ID, "")
                    Salary_Type = S.Value
                Case "municipality_designation" & If(ID > 0, " / " & ID, ""), "municipality designation" & If(ID > 0, " / " & ID, "")
                    Municipality_Designation = S.Value
                Case "disable_gray" & If(ID > 0, " / " & ID, "")
                    Disable_Gray = S.Value
                Case "contact_person" & If(ID > 0, " / " & ID, "")
                    Contact = S.Value
                Case "contact_phone" & If(ID > 0, " / " & ID, "")
                    Contact_Phone = S.Value
                Case "tax_obligated" & If(ID > 0, " / " & ID, "")
                    Tax_Obligated = S.Value
                Case "invoice_expire_days" & If(ID > 0, " / " & ID, "")
                    Invoice_Expire_Days = S.Value
                Case "map_w" & If(ID > 0, " / " & ID, "")
                    Map_W = S.Value
                Case "map_e" & If(ID > 0, " / " & ID, "")
                    Map_E = S.Value
                Case "web_site" & If(ID > 0, " / " & ID, "")
                    Web_Site = S.Value
                Case "allow_users_to_check_cash" & If(ID > 0, " / " & ID, "")
                    Allow_Users_To_Check_Cash = S.Value
                Case "allow_minus_quantity" & If(ID > 0, " / " & ID, "")
                    Allow_Minus_Quantity = S.Value
                Case "plan_type" & If(ID > 0, " / " & ID, "")
                    ' Accepts an enum name or number, ignoring case. IsDefined rejects numbers
                    ' outside the enum, such as "99". A value that fails either test leaves
                    ' Plan_Type unchanged instead of throwing.
                    Dim PlanTypeValue As Account_Plan_Type
                    If [Enum].TryParse(S.Value, True, PlanTypeValue) AndAlso [Enum].IsDefined(GetType(Account_Plan_Type), PlanTypeValue) Then
                        Plan_Type = PlanTypeValue
                    End If
                Case "country_code" & If(ID > 0, " / " & ID, "")
                    ' Converted to Integer first and then to CountryCode, so non-numeric text
                    ' throws.
                    Country_Code = CInt(S.Value)
                Case "ticket type" & If(ID > 0, " / " & ID, "")
                    Ticket_Type = S.Value
                Case "warrant locked ignore" & If(ID > 0, " / " & ID, "")
                    Warrant_Locked_Ignore = S.Value
                Case "articles public server" & If(ID > 0, " / " & ID, "")
                    Articles_Public_Server = S.Value
                Case "disable_fiscal" & If(ID > 0, " / " & ID, ""), "disable fiscal" & If(ID > 0, " / " & ID, "")
                    Disable_Fiscal = S.Value
                Case "disable_invoice" & If(ID > 0, " / " & ID, ""), "disable invoice" & If(ID > 0, " / " & ID, "")
                    Disable_Invoice = S.Value
                Case "max days in advance" & If(ID > 0, " / " & ID, "")
                    ' Stored as Int16, so values above 32767 overflow and throw.
                    Max_Days_In_Advance = S.Value
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Sets one column on the account_x_plan row with the given ID, using this company's Prefix.
    ''' The ID parameter hides the company's own ID property inside this method.
    ''' </summary>
    Public Sub Edit_account_x_plan(Column As String, Value As Object, ID As Integer)

        Update_Tables(New List(Of String) From {Prefix & "account_x_plan"}, ID, Nothing, New List(Of Insert_Pair) From {New Insert_Pair(Column, Value)})

    End Sub
    ''' <summary>
    ''' Loads warrant items in a date range, optionally for one account, and attaches this company
    ''' and the matching plan account to each item. The table comes from From_Date's year, so with
    ''' year-suffixed tables a range that crosses into the next year reads only the first year.
    ''' Date_Column is placed into the SQL text as given.
    ''' </summary>
    Public Function Warrant_Item_Between_Dates(AccountNumber As String, From_Date As Date, To_Date As Date, Date_Column As String) As List(Of Warrant_Item)

        Dim And_Clause As String = If(AccountNumber = "", "", "account_x = '" & EscapeSql(AccountNumber) & "' and")

        ' Without an account, the clause begins with a space followed by the date condition. With
        ' account "100", it reads "account_x = '100' and" followed by the date condition.
        Dim SQL As String = $"{And_Clause} {Date_Column} between '" & DateToSql(From_Date) & "' and '" & DateToSql(To_Date) & "'"
        Dim Warrant_Items_Tabl As String = Warrant_Items_Table(From_Date.Year)
        Dim Items As List(Of Warrant_Item) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of Warrant_Item))(Parent_Connection.Get_Records(Warrant_Items_Tabl, SQL, "", ""))

        For Each Item In Items
            Item.XX = Me
            If Konten_Plan_Source = Konten_Plan_Source.Accountant Then
                ' Find returns Nothing when the number is not in the plan, which leaves Konto
                ' empty for that item.
                Item.Konto = ParentAccountent.Accountant_Plan.List.Find(Function(x) x.Number = Item.Account_X)
            Else
                Item.Konto = Accountant_Plan.List.Find(Function(x) x.Number = Item.Account_X)
            End If
        Next
        Return Items
    End Function

    ''' <summary>
    ''' Works like the other overload but always filters on document_date and can also filter on a
    ''' sub-account. Each filter ends in "and " so they chain: account "100" and sub-account 7 give
    ''' "account_x = '100' and sub_account_id = 7 and document_date between …". A Sub_Account_ID of
    ''' 0 or less adds no filter.
    ''' </summary>
    Public Function Warrant_Item_Between_Dates(AccountNumber As String, Sub_Account_ID As Integer, From_Date As Date, To_Date As Date) As List(Of Warrant_Item)

        Dim And_Clause As String = ""

        If AccountNumber <> "" Then And_Clause &= "account_x = '" & EscapeSql(AccountNumber) & "' and "
        If Sub_Account_ID > 0 Then And_Clause &= "sub_account_id = " & Sub_Account_ID & " and "

        Dim Warrant_Items_Tabl As String = Warrant_Items_Table(From_Date.Year)
        Dim Items As List(Of Warrant_Item) = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of Warrant_Item))(Parent_Connection.Get_Records(Warrant_Items_Tabl, $"{And_Clause}document_date between '" & DateToSql(From_Date) & "' and '" & DateToSql(To_Date) & "'", "", ""))

        For Each Item In Items
            Item.XX = Me
            If Konten_Plan_Source = Konten_Plan_Source.Accountant Then
                Item.Konto = ParentAccountent.Accountant_Plan.List.Find(Function(x) x.Number = Item.Account_X)
            Else
                Item.Konto = Accountant_Plan.List.Find(Function(x) x.Number = Item.Account_X)
            End If
        Next
        Return Items
    End Function

    ''' <summary>
    ''' Items strictly before To_Date in the named column, ordered by number. Only the table for
    ''' To_Date's year is read.
    ''' </summary>
    Public Function Warrant_Items_Before_Date(To_Date As Date, Date_Column As String) As List(Of Warrant_Item)
        Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of Warrant_Item))(Parent_Connection.Get_Records(Warrant_Items_Table(To_Date.Year), $"{Date_Column} < '{To_Date.ToString("yyyy-MM-dd")}'", "number", ""))
    End Function

    ''' <summary>
    ''' Items strictly after FromDate, so rows on FromDate itself are excluded. Results are ordered
    ''' by number and read from FromDate's year table.
    ''' </summary>
    Public Function Warrant_Items_After_Date(FromDate As Date, Date_Column As String) As List(Of Warrant_Item)
        Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of Warrant_Item))(Parent_Connection.Get_Records(Warrant_Items_Table(FromDate.Year), $"{Date_Column} > '{FromDate.ToString("yyyy-MM-dd")}'", "number", ""))
    End Function

    ''' <summary>
    ''' An inclusive range read from From_Date's year table and ordered by number. Unlike the
    ''' Between_Dates overloads, it attaches no Konto or XX.
    ''' </summary>
    Public Function Warrant_Items_In_Year(From_Date As Date, To_Date As Date, Date_Column As String) As List(Of Warrant_Item)
        Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of Warrant_Item))(Parent_Connection.Get_Records(Warrant_Items_Table(From_Date.Year), $"{Date_Column} between '{From_Date.ToString("yyyy-MM-dd")}' and '{To_Date.ToString("yyyy-MM-dd")}'", "number", ""))
    End Function
    ''' <summary>
    ''' Adds one account to this company's account_x_plan table, in the accountant's database when
    ''' there is an accountant. If the insert fails because a table is missing and Solved_Exception
    ''' creates it, the method calls itself to insert again. Any other failure throws with every
    ''' field and the server message.
    ''' </summary>
    Public Sub Insert_New_Account_In_Plan(Plan_Type As Account_Plan_Type, Number As String, _Sub As Int16, Name As String, Description As String)
        Dim DatabaseToUse As String = If(ParentAccountent IsNot Nothing, ParentAccountent.Parent_Connection.Database, Parent_Connection.Database)

        Dim Insert_Data As New Insert_Data With {
            .Database = DatabaseToUse,
            .Table = Prefix & "account_x_plan",
            .List = New List(Of Insert_Pair) From {
                New Insert_Pair("type", CInt(Plan_Type)),
                New Insert_Pair("number", Number),
                New Insert_Pair("sub", CInt(_Sub)),
                New Insert_Pair("name", Name),
                New Insert_Pair("description", Description)
            }
        }

        Dim Result = Zallavex_Module.Get_Data(New Data_In(Parent_Connection.User, Operation_Type.Insert) With {.Insert_Data = Insert_Data}, Parent_Connection.Server_Address)

        If Not Result.Success Then
            If Solved_Exception(New Exception(Result.Message)) Then
                Insert_New_Account_In_Plan(Plan_Type, Number, _Sub, Name, Description)
            Else
                Throw New Exception("Failed to insert new account in plan with number: " & Number & ", sub: " & CInt(_Sub) & ", name: " & Name & ", description: " & Description & ", with message:" & vbCrLf & Result.Message)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Inserts a key/value row into my_settings with no section, on this company's own connection.
    ''' A missing table is created and the insert repeated by recursion, and other failures throw.
    ''' Each call inserts a row; it does not update an existing key.
    ''' </summary>
    Public Sub SaveSettings(Key As String, Value As String)

        Dim Insert_Data As New Insert_Data With {.Database = Parent_Connection.Database, .Table = "my_settings", .List = New List(Of Insert_Pair) From {New Insert_Pair("key0", Key), New Insert_Pair("value", Value)}}
        Dim Result = Zallavex_Module.Get_Data(New Data_In(Parent_Connection.User, Operation_Type.Insert) With {.Insert_Data = Insert_Data}, Parent_Connection.Server_Address)
        If Not Result.Success Then
            If Solved_Exception(New Exception(Result.Message)) Then
                SaveSettings(Key, Value)
            Else
                Throw New Exception("Failed to save setting. Key: " & Key & ", Value: " & Value & ", with message:" & vbCrLf & Result.Message)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes a system-section setting with an upsert: a collision on a unique key updates the
    ''' value and section instead of inserting. Keys listed in SystemSettingsList are refused with
    ''' an exception. Key and value are escaped with MySqlHelper.EscapeString. The statement goes
    ''' through RunQuery, so a failed write raises nothing.
    ''' </summary>
    Public Sub Save_System_Settings(Key As String, Value As String)
        If SystemSettingsList.Contains(Key) Then
            Throw New Exception("System keys Not allowed. Key: " & Key)
        Else
            Dim SafeKey As String = MySqlHelper.EscapeString(If(Key, ""))
            Dim SafeValue As String = MySqlHelper.EscapeString(If(Value, ""))
            RunQuery("INSERT INTO my_settings (`section`, `key0`, `value`) VALUES ('system', '" & SafeKey & "', '" & SafeValue & "') ON DUPLICATE KEY UPDATE `section` = 'system', `value` = '" & SafeValue & "';", "", "")
        End If
    End Sub

    ''' <summary>
    ''' Writes an internal-section setting through Settings_Connection, so an internal company's
    ''' setting lands in the accountant's database. It needs a connection with a User and a
    ''' non-blank Database. Missing-table recovery repeats the insert by recursion, and other
    ''' failures throw.
    ''' </summary>
    Public Sub Save_Internal_Settings(Key As String, Value As String)
        If SystemSettingsList.Contains(Key) Then
            Throw New Exception("System keys Not allowed. Key: " & Key)
        End If

        Dim BaseConnection As User_Connection = Settings_Connection()
        If BaseConnection Is Nothing OrElse BaseConnection.User Is Nothing OrElse String.IsNullOrWhiteSpace(BaseConnection.Database) Then
            Throw New InvalidOperationException("Company settings connection is not available.")
        End If

        Dim Insert_Data As New Insert_Data With {.Database = BaseConnection.Database, .Table = "my_settings", .List = New List(Of Insert_Pair) From {New Insert_Pair("section", "internal"), New Insert_Pair("key0", Key), New Insert_Pair("value", Value)}}
        Dim Result = Zallavex_Module.Get_Data(New Data_In(BaseConnection.User, Operation_Type.Insert) With {.Insert_Data = Insert_Data}, BaseConnection.Server_Address)
        If Not Result.Success Then
            If Solved_Exception(New Exception(Result.Message)) Then
                Save_Internal_Settings(Key, Value)
            Else
                Throw New Exception("Failed to save internal setting. Key: " & Key & ", Value: " & Value & ", with message:" & vbCrLf & Result.Message)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Internal companies (Login_Type.IsInternal) use the accountant's connection for settings when
    ''' it exists. Every other company, and an internal company without one, uses Parent_Connection.
    ''' </summary>
    Public Function Settings_Connection() As User_Connection
        If Login_Type IsNot Nothing AndAlso Login_Type.IsInternal AndAlso ParentAccountent IsNot Nothing AndAlso ParentAccountent.Parent_Connection IsNot Nothing Then
            Return ParentAccountent.Parent_Connection
        End If
        Return Parent_Connection
    End Function
    ''' <summary>
    ''' Returns the value of the first my_settings row with this key0, from any section, on this
    ''' company's own connection. A null value gives an empty string. No row, blank data or any
    ''' exception gives Default as text, and a Nothing default also gives an empty string. A numeric
    ''' default such as 200000000001 comes back as "200000000001".
    ''' </summary>
    Public Function GetSettings(Key As String, Optional [Default] As Object = "") As String
        Try
            Dim SearchData As String = Parent_Connection.Get_Records("my_settings", $"`key0` = '{EscapeSql(Key)}'", "", "1")
            If String.IsNullOrWhiteSpace(SearchData) Then Return If([Default] Is Nothing, "", [Default].ToString)

            Dim Table = Newtonsoft.Json.JsonConvert.DeserializeObject(Of DataTable)(SearchData)
            If Table IsNot Nothing AndAlso Table.Rows.Count > 0 Then Return If(Table.Rows(0)("value") Is DBNull.Value, "", Table.Rows(0)("value").ToString)
        Catch
            Return If([Default] Is Nothing, "", [Default].ToString)
        End Try
        Return If([Default] Is Nothing, "", [Default].ToString)
    End Function

    ''' <summary>
    ''' Builds the lot settings sent with sale and incoming requests. The issue mode comes from the
    ''' internal setting and defaults to FIFO when absent or blank; it is trimmed and upper-cased,
    ''' so " fefo " becomes "FEFO". The expiry and override flags are always True.
    ''' </summary>
    Public Function GetCompanyLotSettings() As Company_Lot_Settings_Data_In
        Dim IssueMode = ReadInternalSetting("lot_issue_mode", "FIFO")
        If String.IsNullOrWhiteSpace(IssueMode) Then IssueMode = "FIFO"

        Return New Company_Lot_Settings_Data_In With {
            .Database = Settings_Connection().Database,
            .Issue_Mode = IssueMode.Trim().ToUpperInvariant(),
            .Expiry_Required = True,
            .Allow_Lot_Override = True
        }
    End Function

    ''' <summary>
    ''' Saves the lot issue mode after normalising it: Nothing counts as FIFO and " fefo " becomes
    ''' "FEFO". Only FIFO and FEFO are accepted. An existing lot_issue_mode row, found by id, is
    ''' updated; otherwise a row is inserted. The value is then read back and compared, and a
    ''' mismatch throws, so success means the stored value can be read again.
    ''' </summary>
    Public Sub SaveCompanyLotSettings(issueMode As String)
        Dim NormalizedMode = If(issueMode, "FIFO").Trim().ToUpperInvariant()
        If NormalizedMode <> "FIFO" AndAlso NormalizedMode <> "FEFO" Then
            Throw New InvalidOperationException("LOT режимот мора да биде FIFO или FEFO.")
        End If

        Dim BaseConnection = Settings_Connection()
        If BaseConnection Is Nothing OrElse BaseConnection.User Is Nothing OrElse String.IsNullOrWhiteSpace(BaseConnection.Database) Then
            Throw New InvalidOperationException("Конекцијата за LOT поставките не е достапна.")
        End If

        ' The id lookup ignores section, while ReadInternalSetting filters on section 'internal'.
        ' The update therefore also sets section to internal so the read-back can find the row.
        Dim SettingId = ReadInternalSettingId("lot_issue_mode")
        Dim DataHandler As Data_In
        If SettingId > 0 Then
            DataHandler = New Data_In(BaseConnection.User, Operation_Type.Update) With {
                .Update_Data = New Update_Data With {
                    .Database = BaseConnection.Database,
                    .Tables = New List(Of String) From {"my_settings"},
                    .ID = SettingId,
                    .Columns = New List(Of Insert_Pair) From {
                        New Insert_Pair("section", "internal"),
                        New Insert_Pair("value", NormalizedMode)
                    }
                }
            }
        Else
            DataHandler = New Data_In(BaseConnection.User, Operation_Type.Insert) With {
                .Insert_Data = New Insert_Data With {
                    .Database = BaseConnection.Database,
                    .Table = "my_settings",
                    .List = New List(Of Insert_Pair) From {
                        New Insert_Pair("section", "internal"),
                        New Insert_Pair("key0", "lot_issue_mode"),
                        New Insert_Pair("value", NormalizedMode)
                    }
                }
            }
        End If

        Dim Result = Zallavex_Module.Get_Data(DataHandler, BaseConnection.Server_Address)
        If Result Is Nothing OrElse Not Result.Success Then
            Throw New InvalidOperationException(If(Result?.Message, "LOT политиката не е зачувана."))
        End If

        If Not String.Equals(ReadInternalSetting("lot_issue_mode", "").Trim(), NormalizedMode, StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidOperationException("LOT политиката не е потврдена по зачувувањето.")
        End If
    End Sub

    ''' <summary>
    ''' Returns the newest matching internal-section row by id. A null value gives an empty string
    ''' rather than Default, while no connection, no row or any exception gives Default.
    ''' </summary>
    Private Function ReadInternalSetting(Key As String, Optional [Default] As String = "") As String
        Try
            Dim BaseConnection = Settings_Connection()
            If BaseConnection Is Nothing Then Return [Default]

            Dim SearchData As String = BaseConnection.Get_Records("my_settings", $"section = 'internal' and key0 = '{EscapeSql(Key)}'", "id desc", "1")
            If String.IsNullOrWhiteSpace(SearchData) Then Return [Default]

            Dim Table = Newtonsoft.Json.JsonConvert.DeserializeObject(Of DataTable)(SearchData)
            If Table Is Nothing OrElse Table.Rows.Count = 0 Then Return [Default]

            Return If(Table.Rows(0)("value") Is DBNull.Value, "", Table.Rows(0)("value").ToString)
        Catch
            Return [Default]
        End Try
    End Function

    ''' <summary>
    ''' Id of the newest row with this key in any section. 0 means not found or unreadable, which
    ''' SaveCompanyLotSettings treats as the cue to insert.
    ''' </summary>
    Private Function ReadInternalSettingId(Key As String) As Integer
        Try
            Dim BaseConnection = Settings_Connection()
            If BaseConnection Is Nothing Then Return 0

            Dim SearchData As String = BaseConnection.Get_Records("my_settings", $"key0 = '{EscapeSql(Key)}'", "id desc", "1")
            If String.IsNullOrWhiteSpace(SearchData) Then Return 0

            Dim Table = Newtonsoft.Json.JsonConvert.DeserializeObject(Of DataTable)(SearchData)
            If Table Is Nothing OrElse Table.Rows.Count = 0 OrElse Table.Rows(0)("id") Is DBNull.Value Then Return 0

            Dim Id As Integer
            Return If(Integer.TryParse(Table.Rows(0)("id").ToString(), Id), Id, 0)
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' A non-positive id, no row, a null value or any exception all count as not enabled.
    ''' </summary>
    Public Function GetArticleLotEnabled(articleId As Integer) As Boolean
        If articleId <= 0 Then Return False
        Try
            Return ReadArticleLotSettingValue(articleId).GetValueOrDefault(False)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads every article_lot_settings row into a map from article id to flag, where "1" or "true"
    ''' in any case means enabled. Rows with non-numeric or non-positive ids are skipped, and a
    ''' later row for the same id replaces an earlier one. Any exception returns an empty map,
    ''' discarding rows already read.
    ''' </summary>
    Public Function GetArticleLotSettings() As Dictionary(Of Integer, Boolean)
        Dim Result As New Dictionary(Of Integer, Boolean)
        If Parent_Connection Is Nothing Then Return Result
        Try
            Dim SearchData As String = Parent_Connection.Get_Records("article_lot_settings", "", "article_id", "")
            If String.IsNullOrWhiteSpace(SearchData) Then Return Result

            Dim Table = Newtonsoft.Json.JsonConvert.DeserializeObject(Of DataTable)(SearchData)
            If Table Is Nothing Then Return Result

            For Each Row As DataRow In Table.Rows
                Dim articleId As Integer
                If Integer.TryParse(Row("article_id").ToString(), articleId) AndAlso articleId > 0 Then
                    Dim LotEnabled As String = If(Row("lot_enabled") Is DBNull.Value, "0", Row("lot_enabled").ToString())
                    Result(articleId) = LotEnabled = "1" OrElse LotEnabled.Equals("true", StringComparison.OrdinalIgnoreCase)
                End If
            Next
        Catch
            Return New Dictionary(Of Integer, Boolean)
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Asks the server for an article's lot stock in a warehouse, excluding zero balances. A bad
    ''' article id or a missing connection throws. A failed request throws with the server message
    ''' or a fixed one. When no table data comes back, an empty table named article_lot_stock is
    ''' returned.
    ''' </summary>
    Public Function GetArticleLotStock(articleId As Integer, warehouseId As Integer) As DataTable
        If articleId <= 0 Then Throw New ArgumentOutOfRangeException(NameOf(articleId))
        If Parent_Connection Is Nothing OrElse Parent_Connection.User Is Nothing Then
            Throw New InvalidOperationException("Конекцијата за LOT залиха не е достапна.")
        End If

        Dim result = Zallavex_Module.Get_Data(New Data_In(Parent_Connection.User, Operation_Type.Get_Article_Lot_Stock) With {
            .Lot_Stock_Request = New Lot_Stock_Request_Data_In With {
                .Database = Parent_Connection.Database,
                .Article_ID = articleId,
                .Warehouse_ID = warehouseId,
                .Include_Zero = False
            }
        }, Parent_Connection.Server_Address)

        If result Is Nothing OrElse Not result.Success Then
            Throw New InvalidOperationException(If(result?.Message, "LOT залихата не може да се вчита."))
        End If

        If result.Tables_Data Is Nothing OrElse result.Tables_Data.Count = 0 OrElse result.Tables_Data(0).Data Is Nothing Then
            Return New DataTable("article_lot_stock")
        End If

        Dim stockData = result.Tables_Data(0).Data
        ' Data may arrive as JSON text or as an object. Objects are serialised first so both forms
        ' go through one DataTable deserialisation, and a Nothing result is replaced by an empty
        ' table.
        Return If(Newtonsoft.Json.JsonConvert.DeserializeObject(Of DataTable)(If(TypeOf stockData Is String, CStr(stockData), Newtonsoft.Json.JsonConvert.SerializeObject(stockData))), New DataTable("article_lot_stock"))
    End Function

    ''' <summary>
    ''' Fetches lot stock and movements in one request. The movement limit is clamped to 50 through
    ''' 5000: 10 becomes 50, 8000 becomes 5000, and the default 2000 passes unchanged.
    ''' </summary>
    Public Function GetLotOverview(Optional includeZero As Boolean = True, Optional movementLimit As Integer = 2000) As Lot_Overview_Result
        If Parent_Connection Is Nothing OrElse Parent_Connection.User Is Nothing Then
            Throw New InvalidOperationException("Конекцијата за LOT прегледот не е достапна.")
        End If

        Dim result = Zallavex_Module.Get_Data(New Data_In(Parent_Connection.User, Operation_Type.Get_Lot_Overview) With {
            .Lot_Overview_Request = New Lot_Overview_Request_Data_In With {
                .Database = Parent_Connection.Database,
                .Include_Zero = includeZero,
                .Movement_Limit = Math.Max(50, Math.Min(5000, movementLimit))
            }
        }, Parent_Connection.Server_Address)

        If result Is Nothing OrElse Not result.Success Then
            Throw New InvalidOperationException(If(result?.Message, "LOT прегледот не може да се вчита."))
        End If

        Dim overview As New Lot_Overview_Result
        If result.Tables_Data Is Nothing Then Return overview

        ' Each returned table is matched by name, ignoring case, and unknown names are ignored. A
        ' table that never arrives leaves that overview property as Lot_Overview_Result created
        ' it.
        For Each item In result.Tables_Data
            If item Is Nothing OrElse item.Data Is Nothing Then Continue For
            Dim dt = If(Newtonsoft.Json.JsonConvert.DeserializeObject(Of DataTable)(If(TypeOf item.Data Is String, CStr(item.Data), Newtonsoft.Json.JsonConvert.SerializeObject(item.Data))), New DataTable)
            If String.Equals(item.Table_Name, "article_lot_stock", StringComparison.OrdinalIgnoreCase) Then
                overview.Stock = dt
            ElseIf String.Equals(item.Table_Name, "article_lot_movements", StringComparison.OrdinalIgnoreCase) Then
                overview.Movements = dt
            End If
        Next

        Return overview
    End Function

    ''' <summary>
    ''' Inserts the article's lot flag as "1" or "0" on this company's own connection, then reads it
    ''' back. If no value is found, or it differs from lotEnabled, the method throws even though the
    ''' insert reported success.
    ''' </summary>
    Public Sub SaveArticleLotSetting(articleId As Integer, lotEnabled As Boolean)
        If articleId <= 0 Then Throw New InvalidOperationException("Недостасува article_id за LOT поставка.")
        Dim BaseConnection = Parent_Connection
        If BaseConnection Is Nothing OrElse BaseConnection.User Is Nothing OrElse String.IsNullOrWhiteSpace(BaseConnection.Database) Then
            Throw New InvalidOperationException("Конекцијата за LOT артиклите не е достапна.")
        End If

        Dim result = Zallavex_Module.Get_Data(New Data_In(BaseConnection.User, Operation_Type.Insert) With {
            .Insert_Data = New Insert_Data With {
                .Database = BaseConnection.Database,
                .Table = "article_lot_settings",
                .List = New List(Of Insert_Pair) From {
                    New Insert_Pair("article_id", articleId.ToString(CultureInfo.InvariantCulture)),
                    New Insert_Pair("lot_enabled", If(lotEnabled, "1", "0"))
                }
            }
        }, BaseConnection.Server_Address)

        If result Is Nothing OrElse Not result.Success Then
            Throw New InvalidOperationException(If(result?.Message, "LOT поставката за артиклот не е зачувана."))
        End If

        Dim savedValue = ReadArticleLotSettingValue(articleId)
        If Not savedValue.HasValue OrElse savedValue.Value <> lotEnabled Then
            Throw New InvalidOperationException("LOT поставката за артиклот не е потврдена по зачувувањето.")
        End If
    End Sub

    ''' <summary>
    ''' Reads the first article_lot_settings row for the article. Nothing means no connection, no
    ''' row or a null flag; otherwise "1" or "true" in any case is True. Exceptions propagate, so
    ''' each caller decides how to treat them.
    ''' </summary>
    Private Function ReadArticleLotSettingValue(articleId As Integer) As Boolean?
        If Parent_Connection Is Nothing Then Return Nothing

        Dim SearchData As String = Parent_Connection.Get_Records("article_lot_settings", $"article_id = {articleId}", "", "1")
        If String.IsNullOrWhiteSpace(SearchData) Then Return Nothing

        Dim table = Newtonsoft.Json.JsonConvert.DeserializeObject(Of DataTable)(SearchData)
        If table Is Nothing OrElse table.Rows.Count = 0 Then Return Nothing

        Dim value = table.Rows(0)("lot_enabled")
        If value Is DBNull.Value Then Return Nothing
        Return value.ToString() = "1" OrElse value.ToString().Equals("true", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Loads all lot role assignments, ordered by connection and role. Rows whose lot_role is not a
    ''' defined Lot_User_Role are skipped, and a null user_id stays Nothing. Any exception returns
    ''' an empty list, so a read failure looks like having no roles.
    ''' </summary>
    Public Function GetLotUserRoles() As List(Of Lot_User_Role_Assignment)
        Dim Result As New List(Of Lot_User_Role_Assignment)
        If Parent_Connection Is Nothing Then Return Result
        Try
            Dim SearchData As String = Parent_Connection.Get_Records("lot_user_roles", "", "user_connection_id, lot_role", "")
            If String.IsNullOrWhiteSpace(SearchData) Then Return Result

            Dim table = Newtonsoft.Json.JsonConvert.DeserializeObject(Of DataTable)(SearchData)
            If table Is Nothing Then Return Result

            For Each row As DataRow In table.Rows
                Dim role As Integer
                If Integer.TryParse(row("lot_role").ToString(), role) AndAlso [Enum].IsDefined(GetType(Lot_User_Role), role) Then
                    Result.Add(New Lot_User_Role_Assignment With {
                        .User_Connection_ID = Convert.ToInt32(row("user_connection_id")),
                        .User_ID = If(row("user_id") IsNot DBNull.Value, CType(Convert.ToInt32(row("user_id")), Integer?), Nothing),
                        .Role = CType(role, Lot_User_Role)
                    })
                End If
            Next
        Catch
            Return New List(Of Lot_User_Role_Assignment)
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Reloads the whole role table on every call. A non-positive connection id is never granted a
    ''' role.
    ''' </summary>
    Public Function HasLotUserRole(userConnectionId As Integer, role As Lot_User_Role) As Boolean
        If userConnectionId <= 0 Then Return False
        Return GetLotUserRoles().Any(Function(item) item.User_Connection_ID = userConnectionId AndAlso item.Role = role)
    End Function

    ''' <summary>
    ''' Grants or revokes one lot role for a user connection. Granting is an upsert: an existing
    ''' pair is updated with the new user, assigner and timestamp. Revoking deletes the pair. The
    ''' role must be a defined enum value or the method throws before any SQL runs. Both paths go
    ''' through RunQuery, so a failed statement raises nothing.
    ''' </summary>
    Public Sub SaveLotUserRole(userConnectionId As Integer, userId As Integer, role As Lot_User_Role, enabled As Boolean, assignedByConnectionId As Integer)
        If userConnectionId <= 0 Then Throw New InvalidOperationException("Недостасува корисничка конекција за LOT улогата.")
        If Not [Enum].IsDefined(GetType(Lot_User_Role), role) Then Throw New InvalidOperationException("Невалидна LOT улога.")

        If enabled Then
            RunQuery("INSERT INTO lot_user_roles (user_connection_id, user_id, lot_role, assigned_by_connection_id) " &
                     "VALUES (" & userConnectionId & ", " & userId & ", " & CInt(role) & ", " & assignedByConnectionId & ") " &
                     "ON DUPLICATE KEY UPDATE user_id = VALUES(user_id), assigned_by_connection_id = VALUES(assigned_by_connection_id), updated_at = CURRENT_TIMESTAMP;", "", "")
        Else
            RunQuery("DELETE FROM lot_user_roles WHERE user_connection_id = " & userConnectionId & " AND lot_role = " & CInt(role) & ";", "", "")
        End If
    End Sub

    ''' <summary>
    ''' Returns True when any item is lot-managed, using the item's own Lot_Enabled flag or, failing
    ''' that, the article's stored setting. As a side effect, each such item is marked Lot_Enabled =
    ''' True. The loop visits every item rather than stopping at the first match, so all of them get
    ''' marked.
    ''' </summary>
    Private Function HasLotEnabledItems(items As IEnumerable(Of DocumentXItem)) As Boolean
        If items Is Nothing Then Return False
        Dim Result As Boolean = False
        For Each item In items
            If item Is Nothing Then Continue For
            Dim ItemLotEnabled As Boolean = item.Lot_Enabled.GetValueOrDefault(False)
            If Not ItemLotEnabled AndAlso item.Article_ID.HasValue Then ItemLotEnabled = GetArticleLotEnabled(item.Article_ID.Value)
            If ItemLotEnabled Then
                item.Lot_Enabled = True
                Result = True
            End If
        Next
        Return Result
    End Function

    ''' <summary>
    ''' Passes for the Owner, Direktor, Manager, LotAdmin and LotOperator connection roles. It also
    ''' passes for a connection holding the Admin or OperatorRole lot role in the role table, which
    ''' is queried only when the connection role does not already pass. Anyone else, or a missing
    ''' connection, gets an exception.
    ''' </summary>
    Private Sub EnsureLotOperatorAccess()
        If Parent_Connection Is Nothing Then Throw New InvalidOperationException("За работа со LOT артикли е потребна улога LOT оператор.")
        If Parent_Connection.Role = User_Role.Owner OrElse
           Parent_Connection.Role = User_Role.Direktor OrElse
           Parent_Connection.Role = User_Role.Manager OrElse
           Parent_Connection.Role = User_Role.LotAdmin OrElse
           Parent_Connection.Role = User_Role.LotOperator OrElse
           HasLotUserRole(Parent_Connection.ID, Lot_User_Role.Admin) OrElse
           HasLotUserRole(Parent_Connection.ID, Lot_User_Role.OperatorRole) Then Return
        Throw New InvalidOperationException("За работа со LOT артикли е потребна улога LOT оператор.")
    End Sub

    ''' <summary>
    ''' Wraps Create_Invoice_Document with the outgoing invoice tables, placing Suffix straight
    ''' after the base name. With Suffix "_advance", year suffix on and Prefix "zz_0000042_", the
    ''' header table is "zz_0000042_outgoing_invoices_advance_2030", which ExtractBaseTableName
    ''' reduces back to "outgoing_invoices".
    ''' </summary>
    Public Function Create_Invoice(Company As Company, ByRef DocX As DocumentX, Suffix As String, Year_Suffix As Boolean) As Data_Out
        Return Create_Invoice_Document(Company, DocX, $"outgoing_invoices{Suffix}", $"outgoing_invoice_items{Suffix}", Year_Suffix)
    End Function

    ''' <summary>
    ''' Registers one invoice built from DocX, using the Company argument's Prefix, database and
    ''' user. The year suffix comes from DocX.Date, which is read only when Year_Suffix is True. A
    ''' missing-table failure is recovered through this object's connection's company and the
    ''' request is resent; any other failure throws with the server message.
    ''' </summary>
    Public Function Create_Invoice_Document(Company As Company, ByRef DocX As DocumentX, Base_Table As String, Items_Table As String, Year_Suffix As Boolean) As Data_Out
        Dim List As New List(Of New_Invoice_Data)

        Dim year_Suffix_Str As String = If(Year_Suffix, "_" & DocX.Date.Value.Year.ToString, "")

        Dim Inv As New New_Invoice_Data With {
            .Base_Table = $"{Company.Prefix}{Base_Table}{year_Suffix_Str}",
            .Items_Table = $"{Company.Prefix}{Items_Table}{year_Suffix_Str}",
            .Client_ID = DocX.Client_ID,
            .Date = DocX.Date,
            .Expire_Date = DocX.Expire_Date,
            .PC_Name = "",
            .Currency_ID = DocX.Currency_ID,
            .Currency_Rate = DocX.Currency_Rate,
            .Note = If(DocX.Note, ""),
            .Subject_ID = DocX.Subject_ID.GetValueOrDefault,
            .Subject_Type = DocX.Type_ID.GetValueOrDefault
            }

        ' A Price_Base that cannot convert to Double is sent as 0. The article id comes from
        ' item.Article, so each item needs its Article object set, whereas Sale uses Article_ID.
        For Each item As DocumentXItem In DocX.Items
            Dim PriceBase As Double = 0
            Try
                PriceBase = CDbl(item.Price_Base)
            Catch ex As Exception
            End Try
            Dim Itm As New New_Invoice_Item_Data With {
                    .Article_ID = item.Article.ID,
                    .Client_ID = DocX.Client_ID,
                    .Price_Out = item.Price_Out,
                    .Tax_Percent = item.Tax_Out,
                    .Quantity = item.Quantity,
                    .Price_Base = PriceBase
                }
            Inv.Items.Add(Itm)
        Next

        List.Add(Inv)
        Dim MyInvoiceList As New New_Invoices_Data With {
            .Database = Company.Parent_Connection.Database,
            .List = List
        }
        Dim Trans As New Data_In(Company.Parent_Connection.User, Operation_Type.Register_Invoices) With {
            .New_Invoices_Data = MyInvoiceList
            }

DoAgain:
        Dim Out As Data_Out = Zallavex_Module.Get_Data(Trans, Company.Parent_Connection.Server_Address)

        If Not Out.Success Then
            If Parent_Connection.Company.Solved_Exception(New Exception(Out.Message)) Then
                GoTo DoAgain
            Else
                Throw New Exception(Out.Message)
            End If
        End If
        Return Out
    End Function

    ''' <summary>
    ''' Registers a sale into the sales tables for Doc.Date's year with stock changes on; when
    ''' Returning is True every quantity is negated (3 becomes -3). Lot access is checked before
    ''' anything is sent. On success the document receives the first UID and number from the reply.
    ''' A missing table is recovered at most once, and any other failure throws with the server
    ''' message.
    ''' </summary>
    Public Sub Sale(Doc As DocumentX, Paid_Amount As Integer, Payment_Method As Payment_Method, Wirehouse_ID As Integer, Returning As Boolean, Note As String)
        Dim List As New List(Of New_Invoice_Data)

        ' Must run before the item loop, because it marks lot items on Doc.Items and those flags
        ' are copied into each request item below.
        Dim LotEnabled As Boolean = HasLotEnabledItems(Doc.Items)
        If LotEnabled Then EnsureLotOperatorAccess()

        Dim Client_ID As Integer = 0
        Try
            ' Any conversion failure while reading Client_ID leaves it at 0.
            Client_ID = Doc.Client_ID
        Catch ex As Exception

        End Try
        ' FromDate falls back to the current time, but the table names below read Doc.Date.Value
        ' directly, so Doc.Date must be set. The expiry date is FromDate plus Invoice_Expire_Days,
        ' for example 15 days later when the setting is 15.
        Dim FromDate As Date = If(Doc.Date, Date.Now)
        Dim ToDate As Date = FromDate.AddDays(Invoice_Expire_Days)
        ' A non-blank Note argument takes precedence over the document's own note.
        Dim _Note As String = If(String.IsNullOrWhiteSpace(Note), If(Doc.Note, ""), Note)
        Dim Inv As New New_Invoice_Data With {
            .Base_Table = $"{Prefix}sales_{Doc.Date.Value.Year}",
            .Items_Table = $"{Prefix}sale_items_{Doc.Date.Value.Year}",
            .Change_Stock = True,
            .Client_ID = Client_ID,
            .Date = FromDate,
            .Expire_Date = ToDate,
            .PC_Name = "",
            .Fiscal = Doc.Fiscal,
            .Note = _Note,
            .Warehouse_ID = Wirehouse_ID,
            .Subject_ID = Doc.Subject_ID.GetValueOrDefault,
            .Subject_Type = Doc.Type_ID.GetValueOrDefault
            }

        For Each item As DocumentXItem In Doc.Items.ToList
            Dim PriceIn As Double = 0
            Dim PriceBase As Double = 0

            ' Prices that cannot convert to Double are sent as 0 instead of aborting the sale.
            Try
                PriceIn = CDbl(item.Price_In)
            Catch ex As Exception

            End Try
            Try
                PriceBase = CDbl(item.Price_Base)
            Catch ex As Exception

            End Try

            Dim Itm As New New_Invoice_Item_Data With {
                    .Article_ID = item.Article_ID,
                    .Quantity = If(Returning, item.Quantity * -1, item.Quantity),
                    .Client_ID = Inv.Client_ID,
                    .Price_Base = PriceBase,
                    .Price_In = PriceIn,
                    .Price_Out = item.Price_Out,
                    .Tax_Percent = item.Tax_Out,
                    .Note = item.Note,
                    .Warehouse_ID = Wirehouse_ID,
                    .Lot_Enabled = item.Lot_Enabled,
                    .Lot_Code = item.Lot_Code,
                    .Lot_Code_Override = item.Lot_Code_Override,
                    .Lot_Expiry_Date = item.Lot_Expiry_Date,
                    .Preferred_Lot_ID = item.Preferred_Lot_ID,
                    .Preferred_Lot_Code = item.Preferred_Lot_Code,
                    .Lot_Override_Used = item.Lot_Override_Used,
                    .Lot_Allocation_JSON = item.Lot_Allocation_JSON
                }
            Inv.Items.Add(Itm)
        Next

        List.Add(Inv)
        ' Lot settings are attached to every sale, lot-managed or not; only the operation type
        ' differs.
        Dim AdditionalData As Company_Lot_Settings_Data_In = GetCompanyLotSettings()
        Dim MyInvoiceList As New New_Invoices_Data With {.Database = Parent_Connection.Database, .List = List, .Lot_Settings = AdditionalData}

        Dim Trans As New Data_In(Parent_Connection.User, If(LotEnabled, Operation_Type.Register_Invoices_Lot, Operation_Type.Register_Invoices)) With {.New_Invoices_Data = MyInvoiceList}

        Dim Solved As Boolean = False
Do_Again:
        Dim Out As Data_Out = Zallavex_Module.Get_Data(Trans, Parent_Connection.Server_Address)
        ' The request carries a single invoice, so First_UID and First_Number identify it.
        If Out.Success Then
            Doc.UID = Out.First_UID.Value
            Doc.Number = Out.First_Number.Value
            Return
        Else
            If Not Solved Then
                ' Recovery runs on the company reached through the document's Parent_Documents
                ' connection, and the Solved flag allows only one retry.
                If Doc.Parent_Documents.Parent_Connection.Company.Solved_Exception(New Exception(Out.Message)) Then
                    Solved = True
                    GoTo Do_Again
                End If
            End If
        End If
        Throw New Exception(Out.Message)
    End Sub

    ''' <summary>
    ''' Registers an incoming document into the incomings tables for Doc.Document_Date's year and
    ''' the connection's warehouse, then updates the cached stock of each article. Prices and taxes
    ''' that cannot convert are sent as 0. Before the request is sent, lot access is checked and
    ''' each lot-managed request item must carry an expiry date.
    ''' </summary>
    Public Function Register_Magmat_Incoming(Doc As DocumentX, PC_Name As String) As Boolean
        Dim List As New List(Of New_Invoice_Data)
        Dim Client_ID As Integer = 0

        Try
            Client_ID = Doc.Client_ID
        Catch ex As Exception

        End Try

        ' A missing document date or expiry date falls back to the current time.
        Dim FromDate As Date = If(Doc.Document_Date, Date.Now)
        Dim ToDate As Date = If(Doc.Expire_Date, Date.Now)

        Dim Inv As New New_Invoice_Data With {
            .Base_Table = Prefix & "incomings_" & CDate(Doc.Document_Date).Year,
            .Items_Table = Prefix & "incoming_items_" & CDate(Doc.Document_Date).Year,
            .Client_ID = Client_ID,
            .Document_Date = FromDate,
            .Document_Number = Doc.Document_Number,
            .Fiscal = Doc.Fiscal,
            .Expire_Date = ToDate,
            .PC_Name = "",
            .Warehouse_ID = Parent_Connection.Warehouse_ID.GetValueOrDefault
            }

        For Each item As DocumentXItem In Doc.Items.ToList
            Dim PriceIn As Double = 0
            Dim PriceOut As Double = 0

            Dim TaxIn As Double = 0
            Dim TaxOut As Double = 0

            Try
                PriceIn = CDbl(item.Price_In)
            Catch ex As Exception

            End Try
            Try
                PriceOut = CDbl(item.Price_Out)
            Catch ex As Exception
            End Try

            Try
                TaxIn = CDbl(item.Tax_In)
            Catch ex As Exception
            End Try
            Try
                TaxOut = CDbl(item.Tax_Out)
            Catch ex As Exception

            End Try
            Dim Itm As New New_Invoice_Item_Data With {
                    .Article_ID = item.Article_ID,
                    .Quantity = item.Quantity,
                    .Price_In = PriceIn,
                    .Price_Out = PriceOut,
                    .Tax_In = TaxIn,
                    .Tax_Out = TaxOut,
                    .Note = item.Note,
                    .Name = item.Name,
                    .Unit = item.Unit,
                    .Code = item.Code,
                    .Supplier_Code = item.Supplier_Code,
                    .Barcode = item.Barcode,
                    .Client_ID = Inv.Client_ID,
                    .Warehouse_ID = Inv.Warehouse_ID,
                    .Variations = item.Variations,
                    .Lot_Enabled = item.Lot_Enabled,
                    .Lot_Code = item.Lot_Code,
                    .Lot_Code_Override = item.Lot_Code_Override,
                    .Lot_Expiry_Date = item.Lot_Expiry_Date,
                    .Preferred_Lot_ID = item.Preferred_Lot_ID,
                    .Preferred_Lot_Code = item.Preferred_Lot_Code,
                    .Lot_Override_Used = item.Lot_Override_Used,
                    .Lot_Allocation_JSON = item.Lot_Allocation_JSON
                }
            Inv.Items.Add(Itm)
        Next
        List.Add(Inv)

        ' The expiry check reads Lot_Enabled as it was copied into Inv.Items from each document
        ' item.
        Dim LotEnabled As Boolean = HasLotEnabledItems(Doc.Items)
        If LotEnabled Then
            EnsureLotOperatorAccess()
            For Each LotItem In Inv.Items.Where(Function(item) item.Lot_Enabled.GetValueOrDefault(False))
                If Not LotItem.Lot_Expiry_Date.HasValue Then Throw New InvalidOperationException("Рокот на траење е задолжителен за секој LOT артикл.")
            Next
        End If

        Dim MyInvoiceList As New New_Invoices_Data With {.Database = Parent_Connection.Database, .List = List, .Lot_Settings = GetCompanyLotSettings()}

        Dim Trans As New Data_In(Parent_Connection.User, If(LotEnabled, Operation_Type.Register_Data_Lot, Operation_Type.Register_Data)) With {.New_Invoices_Data = MyInvoiceList}

        ' RetryCount limits resends after a duplicate document number to 25, while a missing-table
        ' recovery resends without counting. A duplicate-number message is not a missing-table
        ' message, so Solved_Exception returns False and the duplicate branch decides. The 26th
        ' duplicate failure throws.
        Dim RetryCount = 0
Do_Again:
        Dim Out As Data_Out = Zallavex_Module.Get_Data(Trans, Parent_Connection.Server_Address)

        If Out.Success Then

            Doc.UID = Out.First_UID.Value
            Doc.Number = Out.First_Number.Value
            ' After success, Doc.Parent_Documents is replaced with a new DocumentXs on this
            ' connection.
            Doc.Parent_Documents = New DocumentXs(Parent_Connection, "", "")

            Dim StockList As New List(Of Insert_Pair)

            ' The article cache is created and loaded on demand. Each registered quantity is then
            ' added to its article's On_Stock, with a Nothing stock counted as 0: 10 on stock plus
            ' 5 received gives 15. Articles not found in the cache are skipped.
            If Articles Is Nothing Then Articles = New Articles(Me)
            If Articles.List Is Nothing Then Articles.Reload(False)

            For Each item As New_Invoice_Item_Data In Inv.Items
                Dim arikal = Articles.List.Find(Function(x) x.ID = item.Article_ID)
                If arikal IsNot Nothing Then
                    arikal.On_Stock = arikal.On_Stock.GetValueOrDefault + item.Quantity
                End If
            Next
        Else
            If Not Solved_Exception(New Exception(Out.Message)) Then
                If IsDuplicateDocumentNumberMessage(Out.Message) AndAlso RetryCount < 25 Then
                    RetryCount += 1
                    GoTo Do_Again
                End If
                Throw New Exception(Out.Message)
            End If
            GoTo Do_Again
        End If
        Return True
    End Function

    ''' <summary>
    ''' Registers a returning document in the returnings tables for Doc.Document_Date's year, using
    ''' the Register_Incoming operation without warehouse, lot data or missing-table recovery. A
    ''' failure throws with the server message. Success copies the first UID and number onto the
    ''' document.
    ''' </summary>
    Public Function Register_Returning(Doc As DocumentX)
        Dim List As New List(Of New_Invoice_Data)
        Dim Client_ID As Integer = 0

        Try
            Client_ID = Doc.Client_ID
        Catch ex As Exception

        End Try

        Dim FromDate As Date = If(Doc.Document_Date, Date.Now)
        Dim ToDate As Date = If(Doc.Expire_Date, Date.Now)

        Dim Inv As New New_Invoice_Data With {
            .Base_Table = $"{Prefix}returnings_{CDate(Doc.Document_Date).Year}",
            .Items_Table = $"{Prefix}returning_items_{CDate(Doc.Document_Date).Year}",
            .Client_ID = Client_ID,
            .Date = FromDate,
            .Expire_Date = ToDate,
            .PC_Name = ""
            }

        ' Prices and taxes that cannot convert default to 0, as in Register_Magmat_Incoming.
        For Each item As DocumentXItem In Doc.Items.ToList
            Dim PriceIn As Double = 0
            Dim PriceOut As Double = 0

            Dim TaxIn As Double = 0
            Dim TaxOut As Double = 0

            Try
                PriceIn = CDbl(item.Price_In)
            Catch ex As Exception

            End Try
            Try
                PriceOut = CDbl(item.Price_Out)
            Catch ex As Exception
            End Try

            Try
                TaxIn = CDbl(item.Tax_In)
            Catch ex As Exception
            End Try
            Try
                TaxOut = CDbl(item.Tax_Out)
            Catch ex As Exception

            End Try
            Dim Itm As New New_Invoice_Item_Data With {
                    .Article_ID = item.Article_ID,
                    .Quantity = item.Quantity,
                    .Price_In = PriceIn,
                    .Price_Out = PriceOut,
                    .Tax_In = TaxIn,
                    .Tax_Out = TaxOut,
                    .Note = item.Note,
                    .Name = item.Name,
                    .Unit = item.Unit,
                    .Code = item.Code,
                    .Supplier_Code = item.Supplier_Code,
                    .Barcode = item.Barcode,
                    .Client_ID = Inv.Client_ID,
                    .Variations = item.Variations
                }
            Inv.Items.Add(Itm)
        Next
        List.Add(Inv)

        Dim MyInvoiceList As New New_Invoices_Data With {.Database = Parent_Connection.Database, .List = List}

        Dim Out As Data_Out = Zallavex_Module.Get_Data(New Data_In(Parent_Connection.User, Operation_Type.Register_Incoming) With {.New_Invoices_Data = MyInvoiceList}, Parent_Connection.Server_Address)

        If Out.Success Then

            Doc.UID = Out.First_UID.Value
            Doc.Number = Out.First_Number.Value

            For Each item As New_Invoice_Item_Data In Inv.Items
                Dim art = Articles.List.Find(Function(x) x.ID = item.Article_ID)
            Next
        Else
            Throw New Exception(Out.Message)
        End If
        Return True
    End Function

    Public Function Register_Magmat_Incoming(lst As List(Of DocumentXItem), User_ID As Integer, Client_ID As Integer, Warehouse_ID As Integer, Document_Number As String, Document_Date As Date, Expire_Date As Date, Note As String, PC_Name As String, Fiscal As Boolean, Type As DocumentType, ByRef Number As Integer) As Boolean

    End Function

    ''' <summary>
    ''' Hands out 12-digit codes from a per-company counter kept in my_settings under Prefix plus
    ''' "barcode13". A missing, unparseable or out-of-range value restarts at 200000000001. The
    ''' current value is returned and the next one saved: 200000000050 returns itself and saves
    ''' 200000000051, while 999999999999 wraps the saved value back to 200000000001.
    ''' </summary>
    Public Function GetBarcode13() As Long
        Dim Barcode As Long
        If Not Long.TryParse(GetSettings($"{Prefix}barcode13", 200000000001L), Barcode) OrElse Barcode < 200000000001L OrElse Barcode > 999999999999L Then Barcode = 200000000001L
        Dim NextBarcode As Long = If(Barcode >= 999999999999L, 200000000001L, Barcode + 1)
        ' NextBarcode converts implicitly to text for the String parameter of SaveSettings.
        SaveSettings($"{Prefix}barcode13", NextBarcode)
        Return Barcode
    End Function
    ''' <summary>
    ''' Registers an offer for DocX's year, always year-suffixed, with Suffix placed after the year,
    ''' as in "zz_0000042_offers_2030" followed by Suffix. The server reply is returned as is,
    ''' without missing-table recovery or an exception on failure. Items take their id from
    ''' item.Article, and base prices that cannot convert become 0.
    ''' </summary>
    Public Function Create_Offer(UC As User_Connection, ByRef DocX As DocumentX, Suffix As String) As Data_Out
        Dim List As New List(Of New_Invoice_Data)
        Dim year_Suffix As String = "_" & DocX.Date.Value.Year.ToString
        Dim Inv As New New_Invoice_Data With {
            .Base_Table = $"{Prefix}offers{year_Suffix}{Suffix}",
            .Items_Table = $"{Prefix}offer_items{year_Suffix}{Suffix}",
            .Client_ID = DocX.Client_ID,
            .Date = DocX.Date,
            .Expire_Date = DocX.Expire_Date,
            .PC_Name = ""
            }
        For Each item As DocumentXItem In DocX.Items
            Dim PriceBase As Double = 0
            Try
                PriceBase = CDbl(item.Price_Base)
            Catch ex As Exception
            End Try
            Dim Itm As New New_Invoice_Item_Data With {
                    .Article_ID = item.Article.ID,
                    .Client_ID = DocX.Client_ID,
                    .Price_Out = item.Price_Out,
                    .Tax_Percent = item.Tax_Out,
                    .Quantity = item.Quantity,
                    .Price_Base = PriceBase
                }
            Inv.Items.Add(Itm)
        Next

        List.Add(Inv)
        Dim MyInvoiceList As New New_Invoices_Data With {.Database = Parent_Connection.Database, .List = List}
        Dim Transaction As New Data_In(Parent_Connection.User, Operation_Type.Register_Invoices) With {.New_Invoices_Data = MyInvoiceList}
        Return Zallavex_Module.Get_Data(Transaction, Parent_Connection.Server_Address)
    End Function

    ''' <summary>
    ''' Asks the server for the accountant's client states, passing this company's Database and
    ''' Prefix. Only the Accountant_Client_States_Result part of the reply is returned.
    ''' </summary>
    Public Function Get_Accountant_Client_States() As Accountant_Client_States_Out
        Return Zallavex_Module.Get_Data(New Data_In(Parent_Connection.User, Operation_Type.Get_Accountant_Client_States) With {
                                   .Accountant_Client_States = New Accountant_Client_States With {.Database = Database, .Prefix = Prefix}
                                   }, Parent_Connection.Server_Address).Accountant_Client_States_Result

    End Function

End Class
