Imports MySql.Data.MySqlClient
Imports Newtonsoft.Json.Linq

''' <summary>
''' The rows the database tests share on the MariaDB that stubs/database/mariadb.sh starts, which
''' ROOT_DB_SERVER points 001 at: a user with one connection to company_1, and four settings rows.
''' </summary>
Public Class RootDatabaseFixture
    ''' <summary>
    ''' The credentials the fixture stores and every test signs in with; the password reaches the
    ''' users table only as its SHA-256 hash, so signing in with this value succeeds only if Login
    ''' checks it against the same hash.
    ''' </summary>
    Public Const Username As String = "db_tester"
    Public Const Password As String = "db-tester-password"
    ''' <summary>
    ''' Read once per fixture; tests that build a User_Connection by hand pass this same address, so
    ''' they reach the MariaDB holding the rows inserted here.
    ''' </summary>
    Public ReadOnly Server As String = Environment.GetEnvironmentVariable("ROOT_DB_SERVER")

    Public Sub New()
        ' Fails the whole collection at once with the steps to start the database, instead of
        ' letting each test fail later on a connection error.
        If String.IsNullOrWhiteSpace(Server) Then
            Throw New InvalidOperationException("ROOT_DB_SERVER is not set: start the database with 'bash stubs/database/mariadb.sh start' and set ROOT_DB_SERVER=127.0.0.1 (see README).")
        End If
        Using connection As New MySqlConnection($"server={Server};user id=<db-user>;password=<db-password>")
            connection.Open()
            ' The deletes run first and clear rows left by an earlier run, connections before the
            ' company and user they point to, so the inserts never meet a duplicate; the
            ' user_connection insert looks up the new user's id by name, so it must come after the
            ' users insert.
            Using command As New MySqlCommand(
                "DELETE FROM `00_x`.user_connection WHERE company_id = @company; DELETE FROM `00_x`.companies WHERE company_id = @company; " &
                "DELETE FROM `00_x`.users WHERE `user` = @user; DELETE FROM company_1.my_settings WHERE section = @section; " &
                "INSERT INTO `00_x`.users (`user`, passw, name) VALUES (@user, SHA2(@password, 256), @user); " &
                "INSERT INTO `00_x`.companies (company_id, short_name, `database`) VALUES (@company, @company, 'company_1'); " &
                "INSERT INTO `00_x`.user_connection (user_id, company_id, role) VALUES ((SELECT id FROM `00_x`.users WHERE `user` = @user), @company, @role); " &
                "INSERT INTO company_1.my_settings (section, key0, value) VALUES (@section, 'a', '1'), (@section, 'b', '2'), (@section, 'c', '3'), (@section, 'd', '4');", connection)
                ' The parameters are shared by the whole batch: @user fills both the login and the
                ' display name, and @section marks the four settings rows a to d (values 1 to 4)
                ' that GetRecordsAppliesFilterOrderAndLimit reads.
                command.Parameters.AddWithValue("@company", "db-test-company")
                command.Parameters.AddWithValue("@user", Username)
                command.Parameters.AddWithValue("@password", Password)
                command.Parameters.AddWithValue("@section", "db-test")
                ' Stored as the enum's integer value.
                command.Parameters.AddWithValue("@role", CInt(User_Role.Owner))
                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub
End Class

''' <summary>
''' xUnit builds one RootDatabaseFixture for every class marked with this collection name and runs
''' those classes one after another, so the setup above happens once per run and tests sharing the
''' database do not run in parallel.
''' </summary>
<CollectionDefinition("Root database")>
Public Class RootDatabaseCollection
    Implements ICollectionFixture(Of RootDatabaseFixture)
End Class

<Collection("Root database")>
Public Class RootDatabaseTests
    Private ReadOnly Fixture As RootDatabaseFixture

    ''' <summary>
    ''' xUnit passes in the shared fixture; tests use it only for its Server address.
    ''' </summary>
    Public Sub New(fixture As RootDatabaseFixture)
        Me.Fixture = fixture
    End Sub

    ''' <summary>
    ''' Signs in through the real login and returns the user's one connection; Single throws if the
    ''' user has none or more than one, so a stray connection row for this user fails every test
    ''' that calls it.
    ''' </summary>
    Private Shared Function SignIn() As User_Connection
        Dim login = Zallavex_Module.Login(RootDatabaseFixture.Username, RootDatabaseFixture.Password)
        Assert.True(login.Success, login.Message)
        Return login.User.Connections.Single()
    End Function

    <Fact>
    Public Sub LoginAcceptsTheRightPasswordOnly()
        Dim connection = SignIn()
        Assert.Equal("company_1", connection.Database)
        Assert.Equal(RootDatabaseFixture.Username, connection.User.Username)

        ' Same user with a wrong password: the result must fail and carry no user, so nothing
        ' downstream can open a connection from it.
        Dim wrong = Zallavex_Module.Login(RootDatabaseFixture.Username, "wrong password")
        Assert.False(wrong.Success)
        Assert.Null(wrong.User)
    End Sub

    <Fact>
    Public Sub GetRecordsAppliesFilterOrderAndLimit()
        ' Of the four settings rows the filter keeps a, b and c, the descending order gives c, b,
        ' a, and the limit of 2 leaves c and b, so all three arguments must reach the query for
        ' this result.
        Dim rows = JArray.Parse(SignIn().Get_Records("my_settings", "section = 'db-test' and key0 <> 'd'", "key0 desc", "2"))
        Assert.Equal({"c", "b"}, rows.Select(Function(row) CStr(row("key0"))))
    End Sub

    <Fact>
    Public Sub BankAccountAddedIsReadBack()
        Dim accounts As New Bank_Accounts(New Company(Nothing, SignIn()))
        ' The Cyrillic bank name and note also check that the text comes back unchanged.
        Dim result = accounts.Register_New_Result("Стопанска банка", "300000000000017", "додадена од тест")
        Assert.True(result.Success, result.Message)

        ' Reload(True) reads the list again, and the new row is found by the id the insert
        ' reported.
        accounts.Reload(True)
        Dim added = accounts.List.Single(Function(account) account.ID = result.Last_Insert_ID)
        Assert.Equal({"300000000000017", "Стопанска банка", "додадена од тест"}, {added.Account, added.Bank, added.Note})
    End Sub

    <Fact>
    Public Sub InvoiceItemStatusIsWrittenOnlyOnItsConnectionsServer()
        Dim connection = SignIn()
        ' A fresh Guid in the name makes the row unique, so Single finds exactly this run's item
        ' even though earlier runs leave theirs in the table.
        Dim name = $"Ставка {Guid.NewGuid():N}"
        ' A Company built from only a server and a database writes the row directly, apart from
        ' the signed-in connection.
        Dim company As New Company With {.Parent_Connection = New User_Connection With {.Server_Address = Fixture.Server, .Database = "company_1"}}
        company.RunQuery($"INSERT INTO common_invoice_items (name, price, tax, archived) VALUES ('{name}', 100, 18, 0);")
        Dim items As New Common_invoice_Items(connection)
        items.Read(True)
        Dim item = items.List.Single(Function(x) x.Name = name)

        ' The same company on a server that does not answer here: its status cannot change, and
        ' the row on the default server must stay as it is.
        item.Parent_Connection = New User_Connection With {.User = connection.User, .Database = connection.Database, .Server_Address = "127.0.0.2"}
        ' Against the address that does not answer, the change must not take effect: Archived
        ' stays false on the object and in the row read back from the default server.
        item.ChangeStatus()

        Assert.False(item.Archived)
        items.Read(True)
        Assert.False(items.List.Single(Function(x) x.Name = name).Archived)

        ' Back on the signed-in connection the same call goes through, and the re-read row is
        ' archived.
        item.Parent_Connection = connection
        item.ChangeStatus()
        items.Read(True)
        Assert.True(items.List.Single(Function(x) x.Name = name).Archived)
    End Sub

    <Fact>
    Public Sub CompanyDirectSqlWritesAndReadsHotels()
        Dim connection As New User_Connection With {.Server_Address = Fixture.Server, .Database = "company_1"}
        Dim hotels As New Hotels(New Company With {.Parent_Connection = connection})
        Dim name = $"Хотел {Guid.NewGuid():N}"

        ' RegisterItem is expected to leave the new hotel in hotels.List with the given city, with
        ' no separate read.
        hotels.RegisterItem(name, "Улица 1", "1", "Охрид")

        Assert.Equal("Охрид", hotels.List.Single(Function(hotel) hotel.Name = name).City)
    End Sub

    <Fact>
    Public Sub DeletingAPacketLeavesTheArticleWithTheSameID()
        Dim connection As New User_Connection With {.Server_Address = Fixture.Server, .Database = "company_1"}
        Dim company As New Company With {.Parent_Connection = connection}
        Dim name = $"Пакет {Guid.NewGuid():N}"
        ' LAST_INSERT_ID() gives the packet the id of the article inserted just before, so packet
        ' and article share one id.
        company.RunQuery($"INSERT INTO articles (name) VALUES ('{name}'); INSERT INTO articles_packets (id, name, price) VALUES (LAST_INSERT_ID(), '{name}', 1);")
        Dim id = CInt(company.GetRecords($"SELECT id FROM articles_packets WHERE name = '{name}'").Rows(0)(0))

        Dim packets As New ArticlesPackets(company)
        ' Only the packet row may go; the article with the same id must remain, and the test
        ' removes it itself afterwards.
        packets.DeletePacket(id)

        Assert.Empty(company.GetRecords($"SELECT id FROM articles_packets WHERE id = {id}").Rows)
        Assert.Single(company.GetRecords($"SELECT id FROM articles WHERE id = {id} AND name = '{name}'").Rows)
        company.RunQuery($"DELETE FROM articles WHERE id = {id}")
    End Sub

    <Fact>
    Public Sub MssqlPacketKeepsItsArticlesInTheTableWithoutPrefix()
        Dim connection As New User_Connection With {.Server_Address = Fixture.Server, .Database = "company_1"}
        ' The company is marked as an MSSQL source with a prefix, yet the SQL runs on the MariaDB;
        ' the packet's articles are expected in the table with no prefix.
        Dim company As New Company With {.Parent_Connection = connection, .Prefix = "zz_0000099_", .SourceType = DataSourceType.MSSQL}
        Dim name = $"Пакет {Guid.NewGuid():N}"
        company.RunQuery($"INSERT INTO articles_packets (name, price) VALUES ('{name}', 1);")
        Dim packet As New ArticlesPacket(company) With {.ID = CInt(company.GetRecords($"SELECT id FROM articles_packets WHERE name = '{name}'").Rows(0)(0))}

        ' Adds article 5 with quantity 2.5, so the read back checks both the id and that the
        ' fractional quantity is kept.
        packet.AddNew(5, 2.5D)

        Dim item = Assert.Single(packet.GetArticles())
        Assert.Equal({5D, 2.5D}, {CDec(item.ArtID), item.Quantity})
    End Sub

    <Fact>
    Public Sub UsersTurnoverCountsTicketsSoldOnTheLastDay()
        Dim transporter As New Transporter(New User_Connection With {.Server_Address = Fixture.Server, .Database = "company_1"})
        ' GetUsersPromet gets one relation, whose id 1 matches the ticket's relation_id.
        transporter.Relations = New RelationsX(transporter)
        transporter.Relations.List.Add(New RelationX(transporter) With {.ID = 1})
        ' One ticket by user 7 is timed in the afternoon of the range's end day.
        transporter.RunQuery("DROP TABLE IF EXISTS tickets_db_test; CREATE TABLE tickets_db_test (id INT PRIMARY KEY, number INT, user_id INT, relation_id INT, ticket_type SMALLINT, systime DATETIME, deleted_time DATETIME); " &
                             "INSERT INTO tickets_db_test VALUES (1, 1, 7, 1, 0, '2026-03-10 14:00:00', NULL);")
        Try
            ' The end date is midnight of the last day, so the ticket counts only if the report
            ' extends the range to the end of that day.
            Dim report = Assert.Single(GetUsersPromet(transporter, #3/1/2026#, #3/10/2026#, 0, ""))

            Assert.Equal(7, report.User_ID)
            Assert.Single(report.Tickets)
        Finally
            ' Dropping in Finally removes the table even when an assertion fails, and the DROP at
            ' the start clears one left by an interrupted run.
            transporter.RunQuery("DROP TABLE IF EXISTS tickets_db_test;")
        End Try
    End Sub

    <Fact>
    Public Sub UsersTurnoverGathersTheStampsOfAUserWithoutTickets()
        Dim transporter As New Transporter(New User_Connection With {.Server_Address = Fixture.Server, .Database = "company_1"})
        transporter.Markici = New Markici(transporter)
        transporter.Markici.List.Add(New Markica With {.ID = 1, .Name = "Маркица"})
        ' Two stamps of 50 each by user 9, who sold no tickets.
        transporter.RunQuery("DROP TABLE IF EXISTS markici_db_test; CREATE TABLE markici_db_test (id INT PRIMARY KEY, markica_id INT, amount DECIMAL(18,2), user_id INT, systime DATETIME); " &
                             "INSERT INTO markici_db_test VALUES (1, 1, 50, 9, '2026-03-05 09:00:00'), (2, 1, 50, 9, '2026-03-06 09:00:00');")
        Try
            ' The single report, for user 9, must add both stamps: 50 + 50 = 100.
            Dim report = Assert.Single(GetUsersPromet(transporter, #3/1/2026#, #3/10/2026#, 0, ""))

            Assert.Equal(9, report.User_ID)
            Assert.Equal(100D, report.Markici_Amount)
        Finally
            transporter.RunQuery("DROP TABLE IF EXISTS markici_db_test;")
        End Try
    End Sub

    <Fact>
    Public Sub InflowForAPastDayIsStoredOnThatDay()
        Dim connection As New User_Connection With {.Server_Address = Fixture.Server, .Database = "company_1"}
        Dim company As New SyneNo With {.Parent_Connection = connection}
        Dim note = $"Прилив {Guid.NewGuid():N}"
        ' Three days back at ten in the morning, so a value stored as the current time would fall
        ' on today and fail the date check.
        Dim day = Date.Today.AddDays(-3)

        company.VnesiPriliv(day.AddHours(10), 1, "Келнер", 1, 1, 1, "Каса", 1, "Корисник", 500, note)

        Dim rows = company.GetRecords($"select systime from financial_expenses where note = '{note}'").Rows
        Assert.Equal(day, CDate(Assert.Single(rows.Cast(Of DataRow)())("systime")).Date)
    End Sub

    <Fact>
    Public Sub InflowIsReadBackAsAnIncomingExpense()
        Dim connection As New User_Connection With {.Server_Address = Fixture.Server, .Database = "company_1"}
        Dim company As New SyneNo With {.Parent_Connection = connection}
        Dim note = $"Прилив {Guid.NewGuid():N}"

        company.VnesiPriliv(Date.Today.AddDays(-2), 1, "Келнер", 1, 1, 1, "Каса", 1, "Корисник", 500, note)

        Dim expenses As New Financial_Expenses(company)
        ' The range from two days ago to today covers the inflow, and its 500 must come back as
        ' Incoming.
        expenses.Read(True, Date.Today.AddDays(-2), Date.Today)
        Assert.Equal(500D, expenses.List.Single(Function(expense) expense.Note = note).Incoming)
    End Sub

    <Fact>
    Public Sub ExpenseWithCentsAndADocumentIsStoredUnderACommaCulture()
        Dim connection As New User_Connection With {.Server_Address = Fixture.Server, .Database = "company_1"}
        Dim expenses As New Financial_Expenses(New Company With {.Parent_Connection = connection})
        Dim note = $"Трошок {Guid.NewGuid():N}"
        Dim culture = Globalization.CultureInfo.CurrentCulture
        ' mk-MK writes decimals with a comma, so 12.5 would become "12,5" if a step turned the
        ' amount into text under the current culture; the old culture is restored in Finally for
        ' other tests.
        Globalization.CultureInfo.CurrentCulture = New Globalization.CultureInfo("mk-MK")
        Try
            ' The list is read before RegisterItem, and the added expense is then looked up in
            ' that list with its cents and document flag.
            expenses.Read(True, Date.Today.AddDays(-1), Date.Today.AddDays(2))
            expenses.RegisterItem(0, 0, 0, 0, 12.5D, 0D, True, note)
        Finally
            Globalization.CultureInfo.CurrentCulture = culture
        End Try

        Dim added = expenses.List.Single(Function(expense) expense.Note = note)
        Assert.Equal(12.5D, added.Incoming)
        Assert.True(added.Have_Document)
    End Sub
End Class
