' Sends JSON requests to a MySQL stored procedure named get_data and returns its JSON answer,
' which comes back through an output parameter, either as typed Data_Out or Data_Out_Login objects
' or as a JsonObject. Every call first picks a connection string: a local server whose credentials
' come from a DPAPI-protected profile file, or an online server. ConfigureLocalDatabaseRoute sets
' module-wide state that this choice reads, so it must run before the data calls it is meant to
' affect. Most public helpers only validate a User_Connection, build a Data_In and pass it to
' Get_Data; Login, GetDataCore and ExecuteGetDataAsync open their own connections. Separate local
' bootstrap methods write and read user and staff rows directly, and optional trace records go to
' a daily JSON array file.
Imports MySql.Data.MySqlClient
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Text.Json.Nodes

Public Module Zallavex_Module
    ''' <summary>
    ''' ShouldSaveGetDataJson reads this variable on every trace write; only "1", "true" or "yes",
    ''' in any letter case, turn the daily JSON log on.
    ''' </summary>
    Private Const SaveGetDataJsonEnvironmentVariable As String = "MAGMAT_B_SAVE_GET_DATA_JSON"
    ''' <summary>
    ''' Shape of the decrypted profile JSON, filled by System.Text.Json, whose default matching of
    ''' JSON keys to these names is case-sensitive. The initializers only apply when a key is
    ''' absent, and GetLocalRootConnectionString replaces blank or zero values again.
    ''' </summary>
    Private Class RootMySqlConnectionProfile
        Public Property ServerAddress As String
        Public Property Port As UInteger = 3306UI
        Public Property DatabaseName As String = "00_x"
        Public Property Username As String
        Public Property Password As String
        Public Property CharacterSet As String = "utf8mb4"
        Public Property ConnectionTimeout As UInteger = 15UI
        Public Property ConvertZeroDateTime As Boolean = True
        Public Property SslMode As String = "Preferred"
    End Class

    ''' <summary>
    ''' Full path set by ConfigureLocalDatabaseRoute; when it is not blank, GetLocalRootProfilePath
    ''' returns it instead of the path built from the system drive.
    ''' </summary>
    Private _localProfilePathOverride As String
    ''' <summary>
    ''' When True, IsLocalServerAddress treats every address as local, so Login, Get_Data and
    ''' ExecuteGetDataAsync all go to the local profile. GetOnlineData still reaches the online
    ''' server because forceOnline skips that check.
    ''' </summary>
    Private _forceLocalDatabaseRoute As Boolean
    ''' <summary>
    ''' Passed as optional entropy to ProtectedData.Unprotect; it must equal the bytes used when the
    ''' profile was protected, or decryption throws.
    ''' </summary>
    Private ReadOnly LocalConnectionProfileEntropy As Byte() = System.Text.Encoding.UTF8.GetBytes("root.saved-login.credentials.v1")

    ''' <summary>
    ''' Forcing the local route without a path throws before any state changes. A blank path with
    ''' forceLocal False clears the override. A relative path is resolved against the current
    ''' directory at call time, not when the file is later read.
    ''' </summary>
    Public Sub ConfigureLocalDatabaseRoute(profilePath As String, forceLocal As Boolean)
        If forceLocal AndAlso String.IsNullOrWhiteSpace(profilePath) Then
            Throw New ArgumentException("A local database profile path is required.", NameOf(profilePath))
        End If

        _localProfilePathOverride = If(String.IsNullOrWhiteSpace(profilePath), Nothing, System.IO.Path.GetFullPath(profilePath))
        _forceLocalDatabaseRoute = forceLocal
    End Sub

    ''' <summary>
    ''' Returning Nothing whenever the local route is not forced lets callers use the result both as
    ''' a flag and as a connection string. A Nothing databaseName becomes an empty database, so the
    ''' connection opens with no default schema. A missing profile throws InvalidOperationException
    ''' from GetLocalRootConnectionString.
    ''' </summary>
    Public Function GetForcedLocalDatabaseConnectionString(databaseName As String) As String
        If Not _forceLocalDatabaseRoute Then Return Nothing

        Dim builder = New MySqlConnectionStringBuilder(GetLocalRootConnectionString())
        builder.Database = If(databaseName, String.Empty)
        Return builder.ConnectionString
    End Function

    ''' <summary>
    ''' Default online connection string, used when no server address is given. The server comes
    ''' from the ROOT_DB_SERVER environment variable if it is set. It is read once, when the module
    ''' is first initialized, so later changes to the variable have no effect.
    ''' </summary>
    Private cns As Object = "server= '" & If(Environment.GetEnvironmentVariable("ROOT_DB_SERVER"), "203.0.113.10") & "';user id='<db-user>';database='00';password='<db-password>';Convert Zero Datetime=True"
    ''' <summary>
    ''' Three outcomes. A loopback name combined with forceOnline throws. A local route gives the
    ''' profile-based string. Otherwise the result is the default string or the same template with
    ''' the given server. For example, "srv1" without force-local gives the template with server
    ''' srv1, and "srv1" with force-local set gives the local profile.
    ''' </summary>
    Private Function GetConnectionString(Optional ServerAddress As String = "", Optional forceOnline As Boolean = False) As String
        ' Uses the same three loopback names as IsLocalServerAddress, trimmed and lower-cased, so
        ' " LocalHost" is rejected as well. Nothing is handled as an empty string.
        If forceOnline AndAlso {"localhost", "127.0.0.1", "::1"}.Contains((If(ServerAddress, String.Empty)).Trim.ToLowerInvariant) Then
            Throw New ArgumentException("Online upload requires an online server address.", NameOf(ServerAddress))
        End If
        ' The forceOnline guard matters because IsLocalServerAddress returns True for every
        ' address while the force-local flag is set.
        If Not forceOnline AndAlso IsLocalServerAddress(ServerAddress) Then
            Return GetLocalRootConnectionString()
        End If
        If String.IsNullOrWhiteSpace(ServerAddress) Then
            Return CStr(cns)
        Else
            Return String.Format("server= '{0}';user id='<db-user>';database='00';password='<db-password>';Convert Zero Datetime=True", ServerAddress)
        End If
    End Function

    ''' <summary>
    ''' Inserts or updates the local user row. The password is hashed by MySQL's SHA2 with 256 bits,
    ''' so the column holds the hex digest. On a duplicate key every listed column is refreshed and
    ''' confirmed is set back to 1. The `user` column is not in the update list, so an existing row
    ''' keeps its login name.
    ''' </summary>
    Public Sub EnsureLocalRootUser(user As User)
        If user Is Nothing Then
            Throw New ArgumentNullException(NameOf(user))
        End If
        ' Both checks run before any connection opens, so a missing credential never reaches the
        ' database.
        If String.IsNullOrWhiteSpace(user.Username) OrElse String.IsNullOrWhiteSpace(user.Password) Then
            Throw New InvalidOperationException("Local bootstrap user credentials are missing.")
        End If

        ' Only the username and id are traced; the password is never written to the log.
        SessionTraceLog.Write("LocalBootstrap", $"EnsureLocalRootUser START username='{user.Username}' id={user.ID}")

        Using cn = New MySqlConnection(GetLocalRootConnectionString())
            cn.Open()
            Using cmd = New MySqlCommand(
                "INSERT INTO `00_x`.`users` (`id`, `name`, `surname`, `user`, `passw`, `phone`, `email`, `language_id`, `confirmed`) VALUES (@id, @name, @surname, @username, SHA2(@password, 256), @phone, @email, @language_id, 1) ON DUPLICATE KEY UPDATE `name` = VALUES(`name`), `surname` = VALUES(`surname`), `passw` = VALUES(`passw`), `phone` = VALUES(`phone`), `email` = VALUES(`email`), `language_id` = VALUES(`language_id`), `confirmed` = 1;",
                cn)
                ' A non-positive ID is sent as NULL, which leaves the key value to the table
                ' definition instead of inserting 0.
                cmd.Parameters.Add("@id", MySqlDbType.Int32).Value = If(user.ID > 0, CType(user.ID, Object), DBNull.Value)
                cmd.Parameters.Add("@name", MySqlDbType.VarChar).Value = If(String.IsNullOrWhiteSpace(user.Name), DirectCast(DBNull.Value, Object), user.Name)
                cmd.Parameters.Add("@surname", MySqlDbType.VarChar).Value = If(String.IsNullOrWhiteSpace(user.Surname), DirectCast(DBNull.Value, Object), user.Surname)
                cmd.Parameters.Add("@username", MySqlDbType.VarChar).Value = user.Username
                cmd.Parameters.Add("@password", MySqlDbType.VarChar).Value = user.Password
                cmd.Parameters.Add("@phone", MySqlDbType.VarChar).Value = If(String.IsNullOrWhiteSpace(user.Phone), DirectCast(DBNull.Value, Object), user.Phone)
                cmd.Parameters.Add("@email", MySqlDbType.VarChar).Value = If(String.IsNullOrWhiteSpace(user.EMail), DirectCast(DBNull.Value, Object), user.EMail)
                ' Language_ID is nullable; a missing value falls back to language 1.
                cmd.Parameters.Add("@language_id", MySqlDbType.Int32).Value = If(user.Language_ID, 1)
                Dim affected As Integer = cmd.ExecuteNonQuery()
                SessionTraceLog.Write("LocalBootstrap", $"EnsureLocalRootUser END username='{user.Username}' affected={affected}")
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Mirrors a staff list into the local users and user_connection tables with two upserts per
    ''' person, users first so the connection row can refer to the user id. Rows are written one
    ''' command at a time with no transaction, so an exception stops the loop with earlier rows
    ''' already stored. A blank company id, a Nothing list or a list with no positive IDs returns
    ''' without opening a connection.
    ''' </summary>
    Public Sub SaveLocalStaffSnapshot(companyId As String, staff As IEnumerable(Of Staff_Unit))
        If String.IsNullOrWhiteSpace(companyId) OrElse staff Is Nothing Then Return

        ' Only positive IDs are kept, because the ID is the key in users and the fallback key in
        ' user_connection.
        Dim staffRows = staff.Where(Function(item) item IsNot Nothing AndAlso item.ID > 0).ToList
        If staffRows.Count = 0 Then Return

        SessionTraceLog.Write("LocalBootstrap", $"SaveLocalStaffSnapshot START company_id='{companyId}' rows={staffRows.Count}")

        Using cn = New MySqlConnection(GetLocalRootConnectionString())
            cn.Open()

            For Each item In staffRows
                Using userCommand = New MySqlCommand(
                    "INSERT INTO `00_x`.`users` (`id`, `name`, `surname`, `user`, `passw`, `pid`, `phone`, `email`, `language_id`, `confirmed`) VALUES (@id, @name, @surname, @username, @passw, @pid, @phone, @email, @language_id, 1) ON DUPLICATE KEY UPDATE `name` = VALUES(`name`), `surname` = VALUES(`surname`), `user` = VALUES(`user`), `passw` = VALUES(`passw`), `pid` = VALUES(`pid`), `phone` = VALUES(`phone`), `email` = VALUES(`email`), `language_id` = VALUES(`language_id`), `confirmed` = 1;",
                    cn)
                    userCommand.Parameters.Add("@id", MySqlDbType.Int32).Value = item.ID
                    userCommand.Parameters.Add("@name", MySqlDbType.VarChar).Value = DbNullIfEmpty(item.Name)
                    userCommand.Parameters.Add("@surname", MySqlDbType.VarChar).Value = DbNullIfEmpty(item.Surname)
                    ' A blank username becomes "user_" plus the ID, for example ID 42 gives
                    ' "user_42", so this parameter is never NULL.
                    userCommand.Parameters.Add("@username", MySqlDbType.VarChar).Value = DbNullIfEmpty(If(String.IsNullOrWhiteSpace(item.Username), $"user_{item.ID}", item.Username))
                    ' Passw is stored exactly as supplied, unlike EnsureLocalRootUser, which
                    ' hashes the value on the server.
                    userCommand.Parameters.Add("@passw", MySqlDbType.Text).Value = DbNullIfEmpty(item.Passw)
                    userCommand.Parameters.Add("@pid", MySqlDbType.VarChar).Value = DbNullIfEmpty(item.PID)
                    userCommand.Parameters.Add("@phone", MySqlDbType.VarChar).Value = DbNullIfEmpty(item.Phone)
                    userCommand.Parameters.Add("@email", MySqlDbType.VarChar).Value = DbNullIfEmpty(item.EMail)
                    userCommand.Parameters.Add("@language_id", MySqlDbType.Int32).Value = If(item.Language_ID, 1)
                    userCommand.ExecuteNonQuery()
                End Using

                Using connectionCommand = New MySqlCommand(
                    "INSERT INTO `00_x`.`user_connection` (`id`, `user_id`, `company_id`, `user_ok`, `company_ok`, `role`, `warehouse_id`, `gross_sallary`, `hourly_sallary`, `working_hours`, `municipality_code`, `bank_account_number`, `position`, `start_date`) VALUES (@id, @user_id, @company_id, 1, 1, @role, @warehouse_id, @gross_sallary, @hourly_sallary, @working_hours, @municipality_code, @bank_account_number, @position, @start_date) ON DUPLICATE KEY UPDATE `user_id` = VALUES(`user_id`), `company_id` = VALUES(`company_id`), `user_ok` = 1, `company_ok` = 1, `role` = VALUES(`role`), `warehouse_id` = VALUES(`warehouse_id`), `gross_sallary` = VALUES(`gross_sallary`), `hourly_sallary` = VALUES(`hourly_sallary`), `working_hours` = VALUES(`working_hours`), `municipality_code` = VALUES(`municipality_code`), `bank_account_number` = VALUES(`bank_account_number`), `position` = VALUES(`position`), `start_date` = VALUES(`start_date`);",
                    cn)
                    ' A non-positive Connection_ID falls back to the user ID. For example, ID 42
                    ' with Connection_ID 0 writes connection row 42.
                    connectionCommand.Parameters.Add("@id", MySqlDbType.Int32).Value = If(item.Connection_ID > 0, item.Connection_ID, item.ID)
                    connectionCommand.Parameters.Add("@user_id", MySqlDbType.Int32).Value = item.ID
                    ' The company id is trimmed here and in ReadLocalStaffSnapshot, so a value
                    ' with surrounding spaces still matches when read back.
                    connectionCommand.Parameters.Add("@company_id", MySqlDbType.VarChar).Value = companyId.Trim
                    ' The User_Role enum is stored as its integer value; ReadLocalStaffSnapshot
                    ' converts it back with CType.
                    connectionCommand.Parameters.Add("@role", MySqlDbType.Int32).Value = CInt(item.Role)
                    connectionCommand.Parameters.Add("@warehouse_id", MySqlDbType.Int32).Value = DbNullIfNoValue(item.Warehouse_ID)
                    connectionCommand.Parameters.Add("@gross_sallary", MySqlDbType.Decimal).Value = DbNullIfNoValue(item.Gross_Sallary)
                    connectionCommand.Parameters.Add("@hourly_sallary", MySqlDbType.Decimal).Value = DbNullIfNoValue(item.Hourly_Sallary)
                    connectionCommand.Parameters.Add("@working_hours", MySqlDbType.Decimal).Value = DbNullIfNoValue(item.Work_Hours)
                    connectionCommand.Parameters.Add("@municipality_code", MySqlDbType.VarChar).Value = DbNullIfEmpty(item.Municipality_Code)
                    connectionCommand.Parameters.Add("@bank_account_number", MySqlDbType.VarChar).Value = DbNullIfEmpty(item.Bank_Account_Number)
                    connectionCommand.Parameters.Add("@position", MySqlDbType.VarChar).Value = DbNullIfEmpty(item.Position)
                    connectionCommand.Parameters.Add("@start_date", MySqlDbType.Date).Value = DbNullIfNoValue(item.Employed_From)
                    connectionCommand.ExecuteNonQuery()
                End Using
            Next
        End Using

        SessionTraceLog.Write("LocalBootstrap", $"SaveLocalStaffSnapshot END company_id='{companyId}' rows={staffRows.Count}")
    End Sub

    ''' <summary>
    ''' Reads back what SaveLocalStaffSnapshot writes by joining each connection row to its user for
    ''' one company. ID comes from user_id and Connection_ID from the connection row's own id. A
    ''' NULL user_ok or company_ok counts as approved through COALESCE. A blank company id returns
    ''' an empty list without connecting; a missing profile throws.
    ''' </summary>
    Public Function ReadLocalStaffSnapshot(companyId As String) As List(Of Staff_Unit)
        Dim result As New List(Of Staff_Unit)
        If String.IsNullOrWhiteSpace(companyId) Then Return result

        Using cn = New MySqlConnection(GetLocalRootConnectionString())
            cn.Open()
            Using cmd = New MySqlCommand(
                "SELECT uc.id AS connection_id, uc.user_id, uc.company_id, uc.role, uc.warehouse_id, uc.gross_sallary, uc.hourly_sallary, uc.working_hours, uc.municipality_code, uc.bank_account_number, uc.position, uc.start_date, u.name, u.surname, u.user, u.passw, u.pid, u.phone, u.email, u.language_id FROM `00_x`.`user_connection` uc JOIN `00_x`.`users` u ON u.id = uc.user_id WHERE uc.company_id = @company_id AND COALESCE(uc.user_ok, 1) = 1 AND COALESCE(uc.company_ok, 1) = 1;",
                cn)
                cmd.Parameters.Add("@company_id", MySqlDbType.VarChar).Value = companyId.Trim
                Using reader = cmd.ExecuteReader()
                    While reader.Read()
                        ' NULL columns become an empty string for text, 0 for ID, Connection_ID
                        ' and Role, and Nothing for the nullable fields, so a saved Nothing string
                        ' reads back as "".
                        result.Add(New Staff_Unit With {
                            .ID = ReadInt(reader, "user_id"),
                            .Connection_ID = ReadInt(reader, "connection_id"),
                            .Company_ID = ReadString(reader, "company_id"),
                            .Role = CType(ReadInt(reader, "role"), User_Role),
                            .Warehouse_ID = ReadNullableInt(reader, "warehouse_id"),
                            .Gross_Sallary = ReadNullableDecimal(reader, "gross_sallary"),
                            .Hourly_Sallary = ReadNullableDecimal(reader, "hourly_sallary"),
                            .Work_Hours = ReadNullableDecimal(reader, "working_hours"),
                            .Municipality_Code = ReadString(reader, "municipality_code"),
                            .Bank_Account_Number = ReadString(reader, "bank_account_number"),
                            .Position = ReadString(reader, "position"),
                            .Employed_From = ReadNullableDate(reader, "start_date"),
                            .Name = ReadString(reader, "name"),
                            .Surname = ReadString(reader, "surname"),
                            .Username = ReadString(reader, "user"),
                            .Passw = ReadString(reader, "passw"),
                            .PID = ReadString(reader, "pid"),
                            .Phone = ReadString(reader, "phone"),
                            .EMail = ReadString(reader, "email"),
                            .Language_ID = ReadNullableInt(reader, "language_id")
                        })
                    End While
                End Using
            End Using
        End Using

        ' The trace shows the untrimmed company id as passed in, not the trimmed value used in the
        ' query.
        SessionTraceLog.Write("LocalBootstrap", $"ReadLocalStaffSnapshot company_id='{companyId}' rows={result.Count}")
        Return result
    End Function

    ''' <summary>
    ''' Whitespace-only text also becomes NULL; for example "  " is stored as NULL, not as spaces.
    ''' </summary>
    Private Function DbNullIfEmpty(value As String) As Object
        Return If(String.IsNullOrWhiteSpace(value), DirectCast(DBNull.Value, Object), value)
    End Function

    ''' <summary>
    ''' Boxes the value when present, otherwise returns DBNull, so a Nothing nullable is written as
    ''' SQL NULL.
    ''' </summary>
    Private Function DbNullIfNoValue(Of T As Structure)(value As T?) As Object
        Return If(value.HasValue, CType(value.Value, Object), DBNull.Value)
    End Function

    ''' <summary>
    ''' GetOrdinal throws if the column is absent from the result. Non-text columns are turned into
    ''' strings with ToString, so numbers and dates follow the current culture.
    ''' </summary>
    Private Function ReadString(reader As MySqlDataReader, name As String) As String
        Dim ordinal = reader.GetOrdinal(name)
        Return If(reader.IsDBNull(ordinal), String.Empty, reader.GetValue(ordinal).ToString)
    End Function

    ''' <summary>
    ''' A NULL turns into 0, so callers cannot tell a NULL from a stored zero.
    ''' </summary>
    Private Function ReadInt(reader As MySqlDataReader, name As String) As Integer
        Dim ordinal = reader.GetOrdinal(name)
        Return If(reader.IsDBNull(ordinal), 0, Convert.ToInt32(reader.GetValue(ordinal)))
    End Function

    Private Function ReadNullableInt(reader As MySqlDataReader, name As String) As Integer?
        Dim ordinal = reader.GetOrdinal(name)
        Return If(reader.IsDBNull(ordinal), CType(Nothing, Integer?), Convert.ToInt32(reader.GetValue(ordinal)))
    End Function

    Private Function ReadNullableDecimal(reader As MySqlDataReader, name As String) As Decimal?
        Dim ordinal = reader.GetOrdinal(name)
        Return If(reader.IsDBNull(ordinal), CType(Nothing, Decimal?), Convert.ToDecimal(reader.GetValue(ordinal)))
    End Function

    Private Function ReadNullableDate(reader As MySqlDataReader, name As String) As Date?
        Dim ordinal = reader.GetOrdinal(name)
        Return If(reader.IsDBNull(ordinal), CType(Nothing, Date?), Convert.ToDateTime(reader.GetValue(ordinal)))
    End Function

    Private Function IsLocalServerAddress(serverAddress As String) As Boolean
        If _forceLocalDatabaseRoute Then Return True
        If String.IsNullOrWhiteSpace(serverAddress) Then Return False
        Select Case serverAddress.Trim.ToLowerInvariant
            Case "localhost", "127.0.0.1", "::1"
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Produces the route label for trace lines only. The local check runs first, so with
    ''' force-local set even a blank address is labelled "local".
    ''' </summary>
    Private Function DescribeServerRoute(serverAddress As String) As String
        If IsLocalServerAddress(serverAddress) Then Return "local"
        If String.IsNullOrWhiteSpace(serverAddress) Then Return "default-online"
        Return "online"
    End Function

    ''' <summary>
    ''' The profile file is read and decrypted again on each call, so every local connection picks
    ''' up edits to the profile. Blank or zero fields fall back to localhost, port 3306, user root,
    ''' utf8mb4 and a 15-second timeout. The database is always "00", whatever the profile holds.
    ''' </summary>
    Private Function GetLocalRootConnectionString() As String
        SessionTraceLog.Write("LocalBootstrap", "Loading local rootMySQL profile")
        Dim profile = LoadLocalRootConnectionProfile()
        If profile Is Nothing Then
            Throw New InvalidOperationException("Local rootMySQL profile was not found or could not be read.")
        End If

        ' The same fallbacks are repeated here so the log shows the values actually used; the
        ' password is left out.
        SessionTraceLog.Write("LocalBootstrap", $"Local profile loaded server='{If(String.IsNullOrWhiteSpace(profile.ServerAddress), "localhost", profile.ServerAddress)}' port={If(profile.Port = 0UI, 3306UI, profile.Port)} user='{If(String.IsNullOrWhiteSpace(profile.Username), "root", profile.Username)}'")

        Dim builder = New MySqlConnectionStringBuilder() With {
            .Server = If(String.IsNullOrWhiteSpace(profile.ServerAddress), "localhost", profile.ServerAddress),
            .Port = If(profile.Port = 0UI, 3306UI, profile.Port),
            .Database = "00",
            .UserID = If(String.IsNullOrWhiteSpace(profile.Username), "root", profile.Username),
            .Password = profile.Password,
            .CharacterSet = If(String.IsNullOrWhiteSpace(profile.CharacterSet), "utf8mb4", profile.CharacterSet),
            .ConnectionTimeout = If(profile.ConnectionTimeout = 0UI, 15UI, profile.ConnectionTimeout),
            .ConvertZeroDateTime = True
        }

        ' The SSL mode name is parsed without regard to letter case. An unknown name leaves the
        ' builder's own default in place, and Nothing is treated as "Preferred".
        Dim sslMode As MySqlSslMode
        If [Enum].TryParse(If(profile.SslMode, "Preferred"), True, sslMode) Then
            builder.SslMode = sslMode
        End If

        Return builder.ConnectionString
    End Function

    ''' <summary>
    ''' The file holds Base64 text of a DPAPI blob protected with CurrentUser scope, so only the
    ''' same Windows account can decrypt it. A missing file gives Nothing. Bad Base64 or a wrong
    ''' account raises FormatException or CryptographicException, and these are not caught here. A
    ''' JSON literal null also gives Nothing, which GetLocalRootConnectionString reports as not
    ''' found.
    ''' </summary>
    Private Function LoadLocalRootConnectionProfile() As RootMySqlConnectionProfile
        Dim profilePath As String = GetLocalRootProfilePath()
        If Not System.IO.File.Exists(profilePath) Then
            Return Nothing
        End If

        Dim protectedBytes = Convert.FromBase64String(System.IO.File.ReadAllText(profilePath, System.Text.Encoding.UTF8))
        Dim unprotectedBytes = System.Security.Cryptography.ProtectedData.Unprotect(
            protectedBytes,
            LocalConnectionProfileEntropy,
            System.Security.Cryptography.DataProtectionScope.CurrentUser)

        Dim json = System.Text.Encoding.UTF8.GetString(unprotectedBytes)
        Return System.Text.Json.JsonSerializer.Deserialize(Of RootMySqlConnectionProfile)(json)
    End Function

    ''' <summary>
    ''' Checks the override first. Otherwise it uses the root of the drive holding the Windows
    ''' folder, then the root of the system directory, and finally C:\ if both are blank. For
    ''' example, Windows on drive D gives D:\root plus the fixed file name.
    ''' </summary>
    Private Function GetLocalRootProfilePath() As String
        If Not String.IsNullOrWhiteSpace(_localProfilePathOverride) Then
            Return _localProfilePathOverride
        End If

        Dim rootPath As String = System.IO.Path.GetPathRoot(Environment.GetFolderPath(Environment.SpecialFolder.Windows))
        If String.IsNullOrWhiteSpace(rootPath) Then
            rootPath = System.IO.Path.GetPathRoot(Environment.SystemDirectory)
        End If

        If String.IsNullOrWhiteSpace(rootPath) Then
            rootPath = "C:\"
        End If

        Return System.IO.Path.Combine(rootPath, "root", "logo.png")
    End Function

    ''' <summary>
    ''' All failures come back as Data_Out_Login with Success False. A NULL output parameter is
    ''' reported the same way. The password stays in plain text on the returned User.
    ''' </summary>
    Public Function Login(Username As String, Password As String, Optional Spetial_Login As Integer = 1, Optional Program_Code As String = "", Optional ServerAddress As String = "") As Data_Out_Login
        Dim user As Data_Out_Login = Nothing
        Dim data_Out As String = ""
        ' Spetial_Login is cast straight to Operation_Type, so the default 1 and the value 201 are
        ' operation codes sent to get_data. Routing passes forceOnline False, so the force-local
        ' flag applies to logins too.
        Try
            Dim user_get As New User With {.Username = Username, .Password = Password}
            Dim data_In As New Data_In(user_get, CType(Spetial_Login, Operation_Type))
            If Not String.IsNullOrWhiteSpace(Program_Code) Then
                ' Program_Code is sent only when it is not blank, and then trimmed.
                data_In.Program_Code = Program_Code.Trim
            End If
            Dim data_In_ser As String = JsonConvert.SerializeObject(data_In)
            Using cn As New MySqlConnection(GetConnectionString(ServerAddress, False))
                cn.Open()
                Using cmd As New MySqlCommand("get_data", cn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.Add("@data_in", MySqlDbType.JSON).Value = data_In_ser
                    Dim tip As New MySqlParameter("@data_out", MySqlDbType.JSON) With {.Direction = ParameterDirection.Output}
                    cmd.Parameters.Add(tip)
                    cmd.ExecuteNonQuery()
                    If tip.Value IsNot Nothing AndAlso tip.Value IsNot DBNull.Value Then
                        data_Out = tip.Value.ToString()
                        If Not String.IsNullOrEmpty(data_Out) Then
                            ' A literal JSON null deserializes to Nothing, and reading Success on
                            ' it then ends in the general catch as an "Unexpected error".
                            user = JsonConvert.DeserializeObject(Of Data_Out_Login)(data_Out)
                            If user.Success Then
                                If user.User IsNot Nothing Then
                                    ' The typed credentials replace whatever the response carried.
                                    ' Request builders such as BuildReadTablesRequest later send
                                    ' connection.User, so these values travel with every later
                                    ' request.
                                    user.User.Username = Username
                                    user.User.Password = Password
                                    If user.User.Connections IsNot Nothing Then
                                        For Each item In user.User.Connections
                                            ' A connection without a positive warehouse takes the
                                            ' user's warehouse only if that is positive and the
                                            ' role allows it. For example, connection Nothing,
                                            ' user 5 and role MagacionerStriktno gives 5; any
                                            ' other role keeps Nothing.
                                            If Not item.Warehouse_ID.HasValue OrElse item.Warehouse_ID.GetValueOrDefault <= 0 Then
                                                If user.User.Warehouse_ID.HasValue AndAlso user.User.Warehouse_ID.GetValueOrDefault > 0 AndAlso ShouldInheritLoginUserWarehouse(item) Then
                                                    item.Warehouse_ID = user.User.Warehouse_ID
                                                End If
                                            End If
                                            ' The user link and the warehouse are settled before
                                            ' the Transporter is built from the item.
                                            item.User = user.User
                                            item.Transporter = New Transporter(item)
                                        Next
                                    End If
                                End If
                                ' Runs only on success. Operation 201 builds the active teacher
                                ' from the user and Teacher_Info, and any other code clears it. A
                                ' failed login leaves Main_Modul.Active_Teacher as it was.
                                Main_Modul.Active_Teacher = If(Spetial_Login = 201, Teacher.FromUser(user.User, user.Teacher_Info), Nothing)
                            End If
                        Else
                            user = New Data_Out_Login With {.Success = False, .Message = "No data returned from stored procedure"}
                        End If
                    Else
                        user = New Data_Out_Login With {.Success = False, .Message = "No data returned from stored procedure"}
                    End If
                End Using
            End Using
        Catch ex As MySqlException
            user = New Data_Out_Login With {.Success = False, .Message = $"Database error: {ex.Message}"}
        Catch ex As JsonException
            ' The raw response text is appended to the message so a malformed payload can be
            ' inspected from the returned object.
            user = New Data_Out_Login With {.Success = False, .Message = $"Data format error: {ex.Message}{Environment.NewLine}{data_Out}"}
        Catch ex As Exception
            user = New Data_Out_Login With {.Success = False, .Message = $"Unexpected error: {ex.Message}"}
        End Try
        Return user
    End Function

    ''' <summary>
    ''' Looks up the warehouse for a login name on a connection the caller has already opened. A
    ''' missing row, a NULL value or any exception all give Nothing.
    ''' </summary>
    Private Function ReadLoginUserWarehouseId(connection As MySqlConnection, username As String) As Integer?
        If connection Is Nothing OrElse String.IsNullOrWhiteSpace(username) Then Return Nothing

        Try
            Using cmd As New MySqlCommand("SELECT warehouse_id FROM `00_x`.`users` WHERE `user` = @username LIMIT 1", connection)
                cmd.Parameters.AddWithValue("@username", username)
                Dim value = cmd.ExecuteScalar()
                If value Is Nothing OrElse value Is DBNull.Value Then Return Nothing
                Return Convert.ToInt32(value)
            End Using
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Only the two warehouse-keeper roles inherit the user's warehouse in Login; a Nothing
    ''' connection gives False.
    ''' </summary>
    Private Function ShouldInheritLoginUserWarehouse(connection As User_Connection) As Boolean
        If connection Is Nothing Then Return False

        Select Case connection.Role
            Case User_Role.MagacionerStriktno, User_Role.MagacionerStriktnoProdavac
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Normal route: a blank address uses the default online server, and the force-local flag is
    ''' honoured.
    ''' </summary>
    Public Function Get_Data(Data_In As Data_In, Optional ServerAddress As String = "") As Data_Out
        Return GetDataCore(Data_In, ServerAddress, False)
    End Function

    ''' <summary>
    ''' Always goes online. Loopback names throw inside GetConnectionString, which GetDataCore turns
    ''' into a failed Data_Out, and the force-local flag is ignored.
    ''' </summary>
    Public Function GetOnlineData(dataIn As Data_In, Optional serverAddress As String = "") As Data_Out
        Return GetDataCore(dataIn, serverAddress, True)
    End Function

    ''' <summary>
    ''' Serializes the request, traces it, opens the chosen connection, prepares local incoming
    ''' tables when needed, calls get_data, then parses the output into Data_Out. Every exception
    ''' inside Try becomes a Data_Out with Success False instead of propagating, and an END line is
    ''' always logged.
    ''' </summary>
    Private Function GetDataCore(Data_In As Data_In, ServerAddress As String, forceOnline As Boolean) As Data_Out
        Dim result As Data_Out = Nothing
        Dim Data_Out As String = ""
        Dim Data_In_Ser As String = ""
        Dim totalStopwatch = Stopwatch.StartNew()
        ' -1 marks a phase that was never reached, so the END line shows where a failing call
        ' stopped.
        Dim serializeMs As Long = -1
        Dim openMs As Long = -1
        Dim executeMs As Long = -1
        Dim parseMs As Long = -1
        Dim operationName As String = If(Data_In Is Nothing, "null", Data_In.Operation_Type.ToString)
        ' Builds an id such as gd-143005123-a1b2c3, from the clock to the millisecond plus six hex
        ' digits of a new GUID, to tie the START, STEP and END lines of one call together.
        Dim callId As String = $"gd-{Date.Now:HHmmssfff}-{Guid.NewGuid().ToString("N").Substring(0, 6)}"
        Dim serverName As String = If(String.IsNullOrWhiteSpace(ServerAddress), "default", ServerAddress)
        ' Online-forced calls are labelled online-upload whatever address was given.
        Dim routeDescription = If(forceOnline, "online-upload", DescribeServerRoute(ServerAddress))
        SessionTraceLog.Write("Get_Data", $"START id={callId} op={operationName} route={routeDescription} server='{serverName}' {DescribeGetDataRequest(Data_In)}")
        Try
            Dim serializeStopwatch = Stopwatch.StartNew()
            Data_In_Ser = JsonConvert.SerializeObject(Data_In)
            serializeStopwatch.Stop()
            serializeMs = serializeStopwatch.ElapsedMilliseconds
            SessionTraceLog.Write("Get_Data", $"STEP id={callId} serialized bytes={System.Text.Encoding.UTF8.GetByteCount(If(Data_In_Ser, String.Empty))} elapsed={serializeMs}ms")
            TraceGetDataRequest(Data_In, Data_In_Ser, ServerAddress)
            Using cn As New MySqlConnection(GetConnectionString(ServerAddress, forceOnline))
                Dim openStopwatch = Stopwatch.StartNew()
                cn.Open()
                openStopwatch.Stop()
                openMs = openStopwatch.ElapsedMilliseconds
                SessionTraceLog.Write("Get_Data", $"STEP id={callId} connection_open route={routeDescription} server='{cn.DataSource}' database='{cn.Database}' elapsed={openMs}ms")
                ' Only on the local route, and only for the two incoming registration operations,
                ' the per-database tables named in the request are created before get_data runs. A
                ' Nothing Data_In would throw here and end in the general catch.
                If Not forceOnline AndAlso IsLocalServerAddress(ServerAddress) Then
                    If Data_In.Operation_Type = Operation_Type.Register_Incoming OrElse Data_In.Operation_Type = Operation_Type.Register_Lot_Incoming Then
                        EnsureLocalIncomingTables(cn, Data_In)
                    End If
                End If
                Using cmd As New MySqlCommand("get_data", cn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.Add("@data_in", MySqlDbType.JSON).Value = Data_In_Ser
                    Dim tip As New MySqlParameter("@data_out", MySqlDbType.JSON) With {.Direction = ParameterDirection.Output}
                    cmd.Parameters.Add(tip)
                    Dim executeStopwatch = Stopwatch.StartNew()
                    cmd.ExecuteNonQuery()
                    executeStopwatch.Stop()
                    executeMs = executeStopwatch.ElapsedMilliseconds
                    SessionTraceLog.Write("Get_Data", $"STEP id={callId} procedure_executed op={operationName} elapsed={executeMs}ms")
                    ' A NULL output parameter gives a failed result with a message, not an
                    ' exception.
                    If tip.Value IsNot Nothing AndAlso tip.Value IsNot DBNull.Value Then
                        Dim parseStopwatch = Stopwatch.StartNew()
                        Data_Out = tip.Value.ToString()
                        TraceGetDataRawResponse(Data_Out)
                        ' A response that is not a JSON object makes JObject.Parse throw; that
                        ' lands in the JsonException branch as a "Data format error".
                        Dim fixed_Json As JObject = JObject.Parse(Data_Out)
                        ' ReadData responses are left as they are, so table Data strings stay
                        ' strings; CountRows parses them later. Other operations get embedded JSON
                        ' strings expanded before ToObject.
                        If Not Data_In.Operation_Type = Operation_Type.ReadData Then FixNestedJsonStrings(fixed_Json)
                        result = fixed_Json.ToObject(Of Data_Out)
                        TraceGetDataResult(result, fixed_Json)
                        parseStopwatch.Stop()
                        parseMs = parseStopwatch.ElapsedMilliseconds
                        SessionTraceLog.Write("Get_Data", $"STEP id={callId} parsed response_bytes={System.Text.Encoding.UTF8.GetByteCount(If(Data_Out, String.Empty))} elapsed={parseMs}ms")
                    Else
                        result = New Data_Out With {.Success = False, .Message = "No data returned from stored procedure"}
                        TraceGetDataResult(result, Nothing)
                    End If
                End Using
            End Using
        Catch ex As MySqlException
            result = New Data_Out With {.Success = False, .Message = $"Database error: {ex.Message}"}
            TraceGetDataError(ex, Data_In_Ser, Data_Out)
        Catch ex As JsonException
            result = New Data_Out With {.Success = False, .Message = $"Data format error: {ex.Message}"}
            TraceGetDataError(ex, Data_In_Ser, Data_Out)
        Catch ex As Exception
            result = New Data_Out With {.Success = False, .Message = $"Unexpected error: {ex.Message}"}
            TraceGetDataError(ex, Data_In_Ser, Data_Out)
        Finally
            ' Runs after both success and failure. The message is shortened to 180 characters so
            ' one long error cannot flood the session log.
            totalStopwatch.Stop()
            Dim successText As String = If(result Is Nothing, "null", result.Success.ToString)
            Dim statusText As String = If(result Is Nothing, "", result.Status.ToString)
            Dim messageText As String = If(result Is Nothing, "", Preview(result.Message, 180))
            SessionTraceLog.Write("Get_Data", $"END id={callId} op={operationName} route={routeDescription} success={successText} status={statusText} total={totalStopwatch.ElapsedMilliseconds}ms serialize={serializeMs}ms open={openMs}ms execute={executeMs}ms parse={parseMs}ms message='{messageText}'")
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Does nothing without invoice data, a database name or an invoice list. The counter is
    ''' prepared first. Each non-Nothing invoice then gets its base and items tables cloned from the
    ''' incomings and incoming_items templates in the 00_x schema.
    ''' </summary>
    Private Sub EnsureLocalIncomingTables(connection As MySqlConnection, request As Data_In)
        Dim newInvoices = request?.New_Invoices_Data
        If connection Is Nothing OrElse newInvoices Is Nothing OrElse String.IsNullOrWhiteSpace(newInvoices.Database) OrElse newInvoices.List Is Nothing Then Return

        EnsureLocalIncomingUidCounter(connection)

        Dim escapedDatabase = EscapeSqlIdentifier(newInvoices.Database)
        For Each invoice In newInvoices.List
            If invoice Is Nothing Then Continue For
            EnsureLocalIncomingTable(connection, escapedDatabase, invoice.Base_Table, "incomings")
            EnsureLocalIncomingTable(connection, escapedDatabase, invoice.Items_Table, "incoming_items")
        Next
    End Sub

    ''' <summary>
    ''' INSERT IGNORE seeds the gid counter with 1 and leaves an existing row unchanged when a
    ''' unique key rejects the duplicate. Reading the value back confirms a counter exists, and an
    ''' empty value throws, which GetDataCore reports as an "Unexpected error".
    ''' </summary>
    Private Sub EnsureLocalIncomingUidCounter(connection As MySqlConnection)
        Using insertCounter As New MySqlCommand("INSERT IGNORE INTO `00_x`.`my_settings` (`section`, `key0`, `value`) VALUES ('system', 'gid', '1');", connection)
            insertCounter.ExecuteNonQuery()
        End Using

        Using selectCounter As New MySqlCommand("SELECT `value` FROM `00_x`.`my_settings` WHERE `key0` = 'gid' LIMIT 1;", connection)
            Dim counterValue = Convert.ToString(selectCounter.ExecuteScalar(), Globalization.CultureInfo.InvariantCulture)
            If String.IsNullOrWhiteSpace(counterValue) Then
                Throw New InvalidOperationException("Локалниот UID бројач за прием не може да се иницијализира.")
            End If
        End Using

        SessionTraceLog.Write("Get_Data", "local incoming UID counter ready schema='00_x' key='gid'")
    End Sub

    ''' <summary>
    ''' CREATE TABLE IF NOT EXISTS ... LIKE copies the template's structure only once. An existing
    ''' table is kept as is, even if its columns differ from the template. A blank target name is
    ''' skipped.
    ''' </summary>
    Private Sub EnsureLocalIncomingTable(connection As MySqlConnection, escapedDatabaseName As String, targetTableName As String, sourceTableName As String)
        If String.IsNullOrWhiteSpace(targetTableName) Then Return

        Dim escapedTargetTable = EscapeSqlIdentifier(targetTableName)
        Dim escapedSourceTable = EscapeSqlIdentifier(sourceTableName)
        Dim sql = $"CREATE TABLE IF NOT EXISTS `{escapedDatabaseName}`.`{escapedTargetTable}` LIKE `00_x`.`{escapedSourceTable}`;"

        Using cmd As New MySqlCommand(sql, connection)
            cmd.ExecuteNonQuery()
        End Using

        SessionTraceLog.Write("Get_Data", $"local incoming schema ready database='{escapedDatabaseName}' table='{escapedTargetTable}' source='{escapedSourceTable}'")
    End Sub

    ''' <summary>
    ''' Doubles each backtick so the name stays inside its backtick quotes; for example a`b becomes
    ''' a``b. Nothing becomes an empty identifier.
    ''' </summary>
    Private Function EscapeSqlIdentifier(value As String) As String
        Return (If(value, String.Empty)).Replace("`", "``")
    End Function

    ''' <summary>
    ''' Walks a JSON tree recursively and replaces any object property whose string value looks like
    ''' JSON with the parsed token, then descends into it. Properties are copied with ToList first
    ''' because assigning prop.Value changes the object during the loop. String items directly
    ''' inside arrays are not expanded; only object property values are.
    ''' </summary>
    Private Sub FixNestedJsonStrings(token As JToken)
        If token Is Nothing Then Return

        If token.Type = JTokenType.Object Then
            For Each prop As JProperty In DirectCast(token, JObject).Properties().ToList()
                If prop.Value.Type = JTokenType.String Then
                    Dim val As String = prop.Value.Value(Of String)()
                    If LooksLikeJson(val) Then
                        Try
                            ' Escaped quotes are undone before doubled backslashes; for example
                            ' the text {\"x\":1} becomes {"x":1} and then parses to an object. If
                            ' parsing fails, the empty Catch keeps the original string value.
                            val = val.Replace("\""", """")
                            val = val.Replace("\\", "\")
                            prop.Value = JToken.Parse(val)
                            FixNestedJsonStrings(prop.Value)
                        Catch
                        End Try
                    End If
                Else
                    FixNestedJsonStrings(prop.Value)
                End If
            Next
        ElseIf token.Type = JTokenType.Array Then
            For Each child As JToken In DirectCast(token, JArray)
                FixNestedJsonStrings(child)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Only the first non-space character is checked, [ or {; whether the text really parses is
    ''' decided by the caller's JToken.Parse.
    ''' </summary>
    Private Function LooksLikeJson(value As String) As Boolean
        If String.IsNullOrWhiteSpace(value) Then Return False
        Dim trimmed As String = value.TrimStart()
        Return trimmed.StartsWith("[", StringComparison.Ordinal) OrElse trimmed.StartsWith("{", StringComparison.Ordinal)
    End Function


    ''' <summary>
    ''' Returns a short summary for the START line from the first matching request part: yearly
    ''' history, history details, or the tables to read. Any other request, or an exception while
    ''' building the text, gives an empty string.
    ''' </summary>
    Private Function DescribeGetDataRequest(dataIn As Data_In) As String
        If dataIn Is Nothing Then Return ""

        Try
            If dataIn.Article_History_By_Year IsNot Nothing Then
                Return $"history_by_year database='{dataIn.Article_History_By_Year.Database}' article_id={dataIn.Article_History_By_Year.Article_ID}"
            End If
            If dataIn.Article_History_Details IsNot Nothing Then
                Return $"history_details database='{dataIn.Article_History_Details.Database}' article_id={dataIn.Article_History_Details.Article_ID}"
            End If
            If dataIn.Tables_To_Read IsNot Nothing AndAlso dataIn.Tables_To_Read.Count > 0 Then
                Dim tables = dataIn.Tables_To_Read.
                    Where(Function(item) item IsNot Nothing).
                    Select(Function(item) $"{item.Database_Name}.{item.Table_Name} filter='{Preview(item.Filter, 120)}'").
                    ToList()
                Return $"tables={tables.Count} [{String.Join("; ", tables)}]"
            End If
        Catch
        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Masks passwords before anything is recorded. Every failure is swallowed so tracing can never
    ''' change the outcome of a data call. When the environment variable is off, the records are
    ''' still built but AppendDailyGetDataRecord discards them.
    ''' </summary>
    Private Sub TraceGetDataRequest(dataIn As Data_In, dataInJson As String, serverAddress As String)
        Try
            Dim safeJson = SanitizeDataInJson(dataInJson)
            Dim entry = New JObject From {
                {"type", "in"},
                {"operation", dataIn.Operation_Type.ToString},
                {"server", If(String.IsNullOrWhiteSpace(serverAddress), "default", serverAddress)},
                {"data", ParseJsonContent(safeJson)}
            }
            AppendDailyGetDataRecord(entry)
            AppendTraceLine($"REQUEST op={dataIn.Operation_Type} server='{If(String.IsNullOrWhiteSpace(serverAddress), "default", serverAddress)}'")
            If dataIn.Tables_To_Read IsNot Nothing Then
                For Each item In dataIn.Tables_To_Read
                    If item Is Nothing Then Continue For
                    ' The filter is logged in full here, unlike the 120-character preview used in
                    ' the START line.
                    AppendTraceLine($"  READ database='{item.Database_Name}' table='{item.Table_Name}' filter='{item.Filter}' order='{item.Order}' limit='{item.Limit}'")
                Next
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The raw response is stored as parsed JSON when possible, plus a trace line with its length
    ''' and a 500-character preview.
    ''' </summary>
    Private Sub TraceGetDataRawResponse(dataOutJson As String)
        Try
            Dim entry = New JObject From {
                {"type", "out"},
                {"data", ParseJsonContent(dataOutJson)}
            }
            AppendDailyGetDataRecord(entry)
            AppendTraceLine($"RAW_RESPONSE length={If(dataOutJson Is Nothing, 0, dataOutJson.Length)} preview='{Preview(dataOutJson, 500)}'")
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Logs the overall outcome, then one line per returned table. The row count prefers the
    ''' expanded JSON token and falls back to parsing the table's Data.
    ''' </summary>
    Private Sub TraceGetDataResult(dataOut As Data_Out, fixedJson As JObject)
        Try
            If dataOut Is Nothing Then
                AppendTraceLine("RESULT null")
                Return
            End If

            AppendTraceLine($"RESULT success={dataOut.Success} status={dataOut.Status} message='{Preview(dataOut.Message, 250)}'")
            If dataOut.Tables_Data Is Nothing Then Return

            For Each table In dataOut.Tables_Data
                If table Is Nothing Then Continue For
                Dim tableToken = FindTableDataToken(fixedJson, table.Table_Name)
                Dim rows = CountRows(table.Data, tableToken)
                AppendTraceLine($"  TABLE database='{table.Database_Name}' table='{table.Table_Name}' rows={rows} filter='{table.Filter}' preview='{Preview(If(table.Data Is Nothing, "", table.Data.ToString), 500)}'")
            Next
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Adds the masked request and the raw response to the error record only when they exist, so a
    ''' failure before serialization logs just the exception.
    ''' </summary>
    Private Sub TraceGetDataError(ex As Exception, dataInJson As String, dataOutJson As String)
        Try
            AppendTraceLine($"ERROR {ex.GetType().FullName}: {ex.Message}")
            Dim entry = New JObject From {
                {"type", "error"},
                {"exception", ex.GetType().FullName},
                {"message", ex.Message}
            }
            If Not String.IsNullOrWhiteSpace(dataInJson) Then entry("in") = ParseJsonContent(SanitizeDataInJson(dataInJson))
            If Not String.IsNullOrWhiteSpace(dataOutJson) Then entry("out") = ParseJsonContent(dataOutJson)
            AppendDailyGetDataRecord(entry)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The $..Password path searches every depth for properties named exactly Password,
    ''' case-sensitive, and replaces their values with ***. Input that does not parse is returned
    ''' unchanged and therefore unmasked.
    ''' </summary>
    Private Function SanitizeDataInJson(dataInJson As String) As String
        If String.IsNullOrWhiteSpace(dataInJson) Then Return ""
        Try
            Dim token As JToken = JToken.Parse(dataInJson)
            For Each passwordToken In token.SelectTokens("$..Password").ToList()
                passwordToken.Replace("***")
            Next
            Return token.ToString(Formatting.Indented)
        Catch
            Return dataInJson
        End Try
    End Function

    ''' <summary>
    ''' Looks for the lower-case tables_data key and the Table_Name and Data keys exactly as
    ''' written; only the table-name comparison ignores letter case. The first match wins, and a
    ''' missing key or any error gives Nothing.
    ''' </summary>
    Private Function FindTableDataToken(fixedJson As JObject, tableName As String) As JToken
        If fixedJson Is Nothing Then Return Nothing
        Try
            Dim tablesData = TryCast(fixedJson("tables_data"), JArray)
            If tablesData Is Nothing Then Return Nothing
            For Each table In tablesData.OfType(Of JObject)()
                If String.Equals(CType(table("Table_Name"), String), tableName, StringComparison.OrdinalIgnoreCase) Then
                    Return table("Data")
                End If
            Next
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns a count only for arrays. The expanded token is tried first, then the Data text is
    ''' parsed. Nothing or blank text gives 0; an object or text that does not parse gives -1. For
    ''' example, Data "[1,2,3]" gives 3 and "{}" gives -1.
    ''' </summary>
    Private Function CountRows(data As Object, dataToken As JToken) As Integer
        Try
            If dataToken IsNot Nothing AndAlso dataToken.Type = JTokenType.Array Then Return CType(dataToken, JArray).Count
            If data Is Nothing Then Return 0
            Dim raw As String = data.ToString
            If String.IsNullOrWhiteSpace(raw) Then Return 0
            Dim parsed As JToken = JToken.Parse(raw)
            If parsed.Type = JTokenType.Array Then Return CType(parsed, JArray).Count
        Catch
        End Try
        Return -1
    End Function

    ''' <summary>
    ''' Line breaks and tabs turn into spaces, then runs of spaces are collapsed; for example "a" CR
    ''' LF TAB "b" becomes "a b". Longer text is cut to maxLength and "..." is added, so the result
    ''' can be three characters longer than maxLength.
    ''' </summary>
    Private Function Preview(value As String, maxLength As Integer) As String
        If String.IsNullOrEmpty(value) Then Return ""
        Dim compact As String = value.Replace(vbCr, " ").Replace(vbLf, " ").Replace(vbTab, " ")
        While compact.Contains("  ")
            compact = compact.Replace("  ", " ")
        End While
        If compact.Length <= maxLength Then Return compact
        Return compact.Substring(0, maxLength) & "..."
    End Function

    ''' <summary>
    ''' Free-text trace lines share the daily JSON file with the structured records, as objects of
    ''' type trace.
    ''' </summary>
    Private Sub AppendTraceLine(message As String)
        AppendDailyGetDataRecord(New JObject From {
            {"type", "trace"},
            {"message", message}
        })
    End Sub


    ''' <summary>
    ''' Serializes writers within this process only; other processes writing the same daily file are
    ''' not coordinated.
    ''' </summary>
    Private ReadOnly GetDataLogLock As New Object
    ''' <summary>
    ''' Keeps the file a valid JSON array by rewriting it in full for each entry, so the cost grows
    ''' with the file's size. For example, "[", "  {a}", "]" becomes "[", "  {a},", "  {b}", "]".
    ''' The timestamp is added to the caller's JObject itself.
    ''' </summary>
    Private Sub AppendDailyGetDataRecord(entry As JObject)
        If Not ShouldSaveGetDataJson() Then Return
        SyncLock GetDataLogLock
            entry("timestamp") = Date.Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
            Dim logPath As String = GetDailyGetDataLogPath()
            Dim logFolder As String = System.IO.Path.GetDirectoryName(logPath)
            If Not String.IsNullOrWhiteSpace(logFolder) Then IO.Directory.CreateDirectory(logFolder)

            Dim compactEntry As String = entry.ToString(Formatting.None)
            ' A missing or whitespace-only file starts a new array instead of being appended to.
            If Not IO.File.Exists(logPath) OrElse IO.File.ReadAllText(logPath, System.Text.Encoding.UTF8).Trim.Length = 0 Then
                Dim newContent As String = "[" & Environment.NewLine & "  " & compactEntry & Environment.NewLine & "]"
                IO.File.WriteAllText(logPath, newContent, System.Text.Encoding.UTF8)
                Return
            End If

            Dim existing As String = IO.File.ReadAllText(logPath, System.Text.Encoding.UTF8).TrimEnd
            If existing.EndsWith("]", StringComparison.Ordinal) Then
                existing = existing.Substring(0, existing.Length - 1).TrimEnd
            End If
            ' No comma is added when the array is still empty, which happens only when the file
            ' held just "[".
            Dim separator As String = If(existing.EndsWith("[", StringComparison.Ordinal), "", ",")
            Dim updated As String = existing & separator & Environment.NewLine & "  " & compactEntry & Environment.NewLine & "]"
            IO.File.WriteAllText(logPath, updated, System.Text.Encoding.UTF8)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Builds base folder\data\log\year\month\year-month-day.json from local time, so a new file
    ''' starts at local midnight.
    ''' </summary>
    Private Function GetDailyGetDataLogPath() As String
        Dim currentDate As Date = Date.Now
        Dim baseFolder As String = AppContext.BaseDirectory
        Return System.IO.Path.Combine(baseFolder, "data", "log", currentDate.ToString("yyyy"), currentDate.ToString("MM"), $"{currentDate:yyyy-MM-dd}.json")
    End Function

    ''' <summary>
    ''' Blank content becomes JSON null and text that does not parse is kept as a JSON string, so
    ''' every record can still be written.
    ''' </summary>
    Private Function ParseJsonContent(content As String) As JToken
        If String.IsNullOrWhiteSpace(content) Then Return JValue.CreateNull()
        Try
            Return JToken.Parse(content)
        Catch
            Return New JValue(content)
        End Try
    End Function

    ''' <summary>
    ''' The environment is read on every call, so a change to the variable within the process takes
    ''' effect on the next trace write.
    ''' </summary>
    Private Function ShouldSaveGetDataJson() As Boolean
        Dim configuredValue As String = Environment.GetEnvironmentVariable(SaveGetDataJsonEnvironmentVariable)
        Return String.Equals(configuredValue, "1", StringComparison.OrdinalIgnoreCase) _
            OrElse String.Equals(configuredValue, "true", StringComparison.OrdinalIgnoreCase) _
            OrElse String.Equals(configuredValue, "yes", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Takes a request that is already JSON text and returns the response as a System.Text.Json
    ''' object without expanding embedded strings. Unlike GetDataCore, it logs an exception and then
    ''' rethrows it. Routing matches Get_Data: forceOnline is off, so the force-local flag applies.
    ''' </summary>
    Public Async Function ExecuteGetDataAsync(payload As String, Optional ServerAddress As String = "") As Task(Of JsonObject)
        Dim callId As String = $"gda-{Date.Now:HHmmssfff}-{Guid.NewGuid().ToString("N").Substring(0, 6)}"
        Dim routeDescription As String = DescribeServerRoute(ServerAddress)
        Dim serverName As String = If(String.IsNullOrWhiteSpace(ServerAddress), "default", ServerAddress)
        Dim totalStopwatch As Stopwatch = Stopwatch.StartNew()
        Dim openMs As Long = -1
        Dim executeMs As Long = -1
        Dim parseMs As Long = -1
        SessionTraceLog.Write("Get_Data_Async", $"START id={callId} route={routeDescription} server='{serverName}' payload_bytes={System.Text.Encoding.UTF8.GetByteCount(If(payload, String.Empty))}")

        Try
            Using connection = New MySqlConnection(GetConnectionString(ServerAddress, False))
                Dim openStopwatch As Stopwatch = Stopwatch.StartNew()
                Await connection.OpenAsync()
                openStopwatch.Stop()
                openMs = openStopwatch.ElapsedMilliseconds
                SessionTraceLog.Write("Get_Data_Async", $"STEP id={callId} connection_open route={routeDescription} server='{connection.DataSource}' database='{connection.Database}' elapsed={openMs}ms")
                Using command = New MySqlCommand("get_data", connection)
                    command.CommandType = CommandType.StoredProcedure
                    command.Parameters.Add("@data_in", MySqlDbType.LongText).Value = payload
                    Dim dataOutParameter = command.Parameters.Add("@data_out", MySqlDbType.LongText)
                    dataOutParameter.Direction = ParameterDirection.Output
                    ' The output parameter's size is set explicitly to 1048576.
                    dataOutParameter.Size = 1048576

                    Dim executeStopwatch As Stopwatch = Stopwatch.StartNew()
                    Await command.ExecuteNonQueryAsync()
                    executeStopwatch.Stop()
                    executeMs = executeStopwatch.ElapsedMilliseconds
                    SessionTraceLog.Write("Get_Data_Async", $"STEP id={callId} procedure_executed elapsed={executeMs}ms")
                    Dim responseText As String = If(dataOutParameter.Value Is Nothing, "", dataOutParameter.Value.ToString())
                    ' DBNull.Value.ToString gives an empty string, so a NULL output also ends in
                    ' this exception.
                    If String.IsNullOrWhiteSpace(responseText) Then
                        Throw New InvalidOperationException("No response from procedure.")
                    End If

                    Dim parseStopwatch As Stopwatch = Stopwatch.StartNew()
                    Dim root As JsonNode = JsonNode.Parse(responseText)
                    ' A literal null root leaves responseObject Nothing, which throws below. An
                    ' array or scalar root makes AsObject throw InvalidOperationException.
                    Dim responseObject As JsonObject = root?.AsObject()
                    parseStopwatch.Stop()
                    parseMs = parseStopwatch.ElapsedMilliseconds
                    SessionTraceLog.Write("Get_Data_Async", $"STEP id={callId} parsed response_bytes={System.Text.Encoding.UTF8.GetByteCount(responseText)} elapsed={parseMs}ms")
                    If responseObject Is Nothing Then
                        Throw New InvalidOperationException("Invalid response from procedure.")
                    End If

                    Return responseObject
                End Using
            End Using
        Catch ex As Exception
            SessionTraceLog.Write("Get_Data_Async", $"ERROR id={callId} route={routeDescription} {ex.GetType().FullName}: {ex.Message}")
            ' Throw without an argument keeps the original stack trace for the caller.
            Throw
        Finally
            totalStopwatch.Stop()
            SessionTraceLog.Write("Get_Data_Async", $"END id={callId} route={routeDescription} total={totalStopwatch.ElapsedMilliseconds}ms open={openMs}ms execute={executeMs}ms parse={parseMs}ms")
        End Try
    End Function

    ''' <summary>
    ''' Serializes with Newtonsoft through BuildDataInPayload, the same serializer GetDataCore uses,
    ''' so both paths send the same request text.
    ''' </summary>
    Public Async Function ExecuteGetDataAsync(dataIn As Data_In, Optional ServerAddress As String = "") As Task(Of JsonObject)
        Return Await ExecuteGetDataAsync(BuildDataInPayload(dataIn), ServerAddress)
    End Function

    Public Function BuildDataInPayload(dataIn As Data_In) As String
        Return JsonConvert.SerializeObject(dataIn)
    End Function

    ''' <summary>
    ''' Null entries are dropped, and entries with a blank Database_Name get the connection's
    ''' database. This changes the caller's Table_To_Read objects in place. A list left empty after
    ''' filtering throws ArgumentException.
    ''' </summary>
    Public Function BuildReadTablesRequest(connection As User_Connection, tablesToRead As IEnumerable(Of Table_To_Read)) As Data_In
        If connection Is Nothing Then Throw New ArgumentNullException(NameOf(connection))
        If connection.User Is Nothing Then Throw New InvalidOperationException("The connection does not have an assigned user.")
        If tablesToRead Is Nothing Then Throw New ArgumentNullException(NameOf(tablesToRead))

        Dim preparedTables = tablesToRead.Where(Function(item) item IsNot Nothing).ToList()
        If preparedTables.Count = 0 Then
            Throw New ArgumentException("At least one table is required.", NameOf(tablesToRead))
        End If

        For Each tableRead In preparedTables
            If String.IsNullOrWhiteSpace(tableRead.Database_Name) Then
                tableRead.Database_Name = connection.Database
            End If
        Next

        Return New Data_In(connection.User, Operation_Type.ReadData) With {.Tables_To_Read = preparedTables}
    End Function

    ''' <summary>
    ''' Turns failed responses into exceptions, using the message when present. No server address is
    ''' passed, so the default route applies rather than connection.Server_Address. Nothing for
    ''' Tables_Data becomes an empty list.
    ''' </summary>
    Public Function ReadMultipleTables(connection As User_Connection, tablesToRead As IEnumerable(Of Table_To_Read)) As List(Of Table_Result)
        Dim dataOut As Data_Out = Get_Data(BuildReadTablesRequest(connection, tablesToRead))
        If dataOut Is Nothing Then Throw New Exception("No data returned from get_data.")
        If Not dataOut.Success Then Throw New Exception(If(dataOut.Message, "Failed to read tables."))
        Return If(dataOut.Tables_Data, New List(Of Table_Result))
    End Function

    Public Async Function ReadMultipleTablesAsync(connection As User_Connection, tablesToRead As IEnumerable(Of Table_To_Read)) As Task(Of List(Of Table_Result))
        ' Task.Run moves the blocking call onto a pool thread; exceptions surface when the task is
        ' awaited.
        Return Await Task.Run(Function() ReadMultipleTables(connection, tablesToRead))
    End Function

    ''' <summary>
    ''' maxOrders is clamped to 1..15 and the same value is used for both Max_Orders and Max_Items;
    ''' for example 0 gives 1 and 40 gives 15. The request goes to the connection's own server
    ''' address.
    ''' </summary>
    Public Function GetCoffeeMonitor(connection As User_Connection, Optional saleItemsTable As String = "", Optional maxOrders As Integer = 15) As Data_Out
        If connection Is Nothing Then Throw New ArgumentNullException(NameOf(connection))
        If connection.User Is Nothing Then Throw New InvalidOperationException("The connection does not have an assigned user.")
        If String.IsNullOrWhiteSpace(connection.Database) Then Throw New InvalidOperationException("The connection does not have a database name.")

        Return Get_Data(New Data_In(connection.User, Operation_Type.Coffee_Monitor) With {
            .Coffee_Monitor_Data = New Coffee_Monitor_Data_In With {
                .Database = connection.Database,
                .Sale_Items_Table = saleItemsTable,
                .Max_Orders = Math.Min(Math.Max(1, maxOrders), 15),
                .Max_Items = Math.Min(Math.Max(1, maxOrders), 15)
            }
        }, connection.Server_Address)
    End Function

    ''' <summary>
    ''' Counts exact role matches. A missing result, user or connection list gives 0.
    ''' </summary>
    Public Function CountConnectionsWithRole(loginResult As Data_Out_Login, requiredRole As User_Role) As Integer
        If loginResult Is Nothing OrElse loginResult.User Is Nothing OrElse loginResult.User.Connections Is Nothing Then Return 0
        Return loginResult.User.Connections.FindAll(Function(connection) connection.Role = requiredRole).Count
    End Function

    ''' <summary>
    ''' Returns the first connection with the role, even if several exist; CountConnectionsWithRole
    ''' shows whether it is the only one. A missing chain gives Nothing.
    ''' </summary>
    Public Function GetSingleConnectionForRole(loginResult As Data_Out_Login, requiredRole As User_Role) As User_Connection
        If loginResult Is Nothing OrElse loginResult.User Is Nothing OrElse loginResult.User.Connections Is Nothing Then Return Nothing
        Return loginResult.User.Connections.Find(Function(connection) connection.Role = requiredRole)
    End Function
    ''' <summary>
    ''' Asks the server for the next document number on the default route. An unsuccessful response
    ''' or a missing Get_Number_Result throws, using the server message when there is one. Count is
    ''' passed through unchecked.
    ''' </summary>
    Public Function GetNextNumber(connection As User_Connection, tableName As String, Optional count As Integer = 1) As Integer
        If connection Is Nothing Then Throw New ArgumentNullException(NameOf(connection))
        If connection.User Is Nothing Then Throw New InvalidOperationException("The connection does not have an assigned user.")
        If String.IsNullOrWhiteSpace(connection.Database) Then Throw New InvalidOperationException("The connection does not have a database name.")
        If String.IsNullOrWhiteSpace(tableName) Then Throw New ArgumentException("Table name is required.", NameOf(tableName))

        Dim dataOut As Data_Out = Get_Data(New Data_In(connection.User, Operation_Type.Get_Number) With {
            .Get_Number_Data = New Get_Number_Data_In With {
                .Database = connection.Database,
                .Document_Name = tableName,
                .Count = count
            }
        })
        If dataOut.Success AndAlso dataOut.Get_Number_Result IsNot Nothing Then
            Return dataOut.Get_Number_Result.Number
        End If
        Throw New Exception(If(dataOut?.Message, "Failed to get next number."))
    End Function

    Public Async Function GetNextNumberAsync(connection As User_Connection, tableName As String, Optional count As Integer = 1) As Task(Of Integer)
        Return Await Task.Run(Function() GetNextNumber(connection, tableName, count))
    End Function

    ''' <summary>
    ''' The database name travels in Simple_String rather than in a dedicated request object.
    ''' </summary>
    Public Function BuildTransporterNumbersRequest(connection As User_Connection) As Data_In
        If connection Is Nothing Then Throw New ArgumentNullException(NameOf(connection))
        If connection.User Is Nothing Then Throw New InvalidOperationException("The connection does not have an assigned user.")
        If String.IsNullOrWhiteSpace(connection.Database) Then Throw New InvalidOperationException("The connection does not have a database name.")

        Return New Data_In(connection.User, Operation_Type.Transporter_Numbers) With {
            .Simple_String = connection.Database
        }
    End Function

    ''' <summary>
    ''' The empty address selects the default online server, or the local profile when the local
    ''' route is forced.
    ''' </summary>
    Public Async Function GetTransporterNumbersAsync(connection As User_Connection) As Task(Of JsonObject)
        Return Await ExecuteGetDataAsync(BuildTransporterNumbersRequest(connection), "")
    End Function

    ''' <summary>
    ''' Validation ranges: article and client IDs must be positive, warehouse 0 is accepted but
    ''' negative is not, quantity must be above zero, and priceOut is not checked. The operator's
    ''' warehouse comes from the connection, and justChecking is passed through to the server.
    ''' </summary>
    Public Function ReserveArticle(connection As User_Connection, articleId As Integer, clientId As Integer, warehouseId As Integer,
                                   quantity As Decimal, priceOut As Decimal, Optional dueDate As Date? = Nothing,
                                   Optional note As String = "", Optional justChecking As Boolean = False) As Data_Out
        If connection Is Nothing Then Throw New ArgumentNullException(NameOf(connection))
        If connection.User Is Nothing Then Throw New InvalidOperationException("The connection does not have an assigned user.")
        If String.IsNullOrWhiteSpace(connection.Database) Then Throw New InvalidOperationException("The connection does not have a database name.")
        If articleId <= 0 Then Throw New ArgumentOutOfRangeException(NameOf(articleId))
        If clientId <= 0 Then Throw New ArgumentOutOfRangeException(NameOf(clientId))
        If warehouseId < 0 Then Throw New ArgumentOutOfRangeException(NameOf(warehouseId))
        If quantity <= Decimal.Zero Then Throw New ArgumentOutOfRangeException(NameOf(quantity))

        Return Get_Data(New Data_In(connection.User, Operation_Type.Article_Reservation) With {
            .Article_Reservation_Data = New Article_Reservation_Data_In With {
                .Database = connection.Database,
                .Article_ID = articleId,
                .Client_ID = clientId,
                .Warehouse_ID = warehouseId,
                .Operator_Warehouse_ID = connection.Warehouse_ID,
                .Quantity = quantity,
                .Price_Out = priceOut,
                .Due_Date = dueDate,
                .Note = note,
                .Just_Checking = justChecking
            }
        })
    End Function

    ''' <summary>
    ''' By default it asks for status 1 with no warehouse or year filter; Nothing values are sent as
    ''' they are for the server to interpret.
    ''' </summary>
    Public Function GetArticleReservations(connection As User_Connection, Optional warehouseId As Integer? = Nothing,
                                           Optional status As Integer? = 1, Optional year As Integer? = Nothing) As Data_Out
        If connection Is Nothing Then Throw New ArgumentNullException(NameOf(connection))
        If connection.User Is Nothing Then Throw New InvalidOperationException("The connection does not have an assigned user.")
        If String.IsNullOrWhiteSpace(connection.Database) Then Throw New InvalidOperationException("The connection does not have a database name.")

        Return Get_Data(New Data_In(connection.User, Operation_Type.Get_Article_Reservations) With {
            .Article_Reservation_List_Data = New Article_Reservation_List_Data_In With {
                .Database = connection.Database,
                .Warehouse_ID = warehouseId,
                .Status = status,
                .Year = year
            }
        })
    End Function

    ''' <summary>
    ''' Only the fixed asset id is range-checked; prefix and the date bounds are passed through
    ''' unchecked, and Nothing dates stay Nothing.
    ''' </summary>
    Public Function BuildFixedAssetDepreciationsRequest(connection As User_Connection, prefix As String, fixedAssetId As Integer,
                                                        Optional fromDate As Date? = Nothing, Optional toDate As Date? = Nothing) As Data_In
        If connection Is Nothing Then Throw New ArgumentNullException(NameOf(connection))
        If connection.User Is Nothing Then Throw New InvalidOperationException("The connection does not have an assigned user.")
        If String.IsNullOrWhiteSpace(connection.Database) Then Throw New InvalidOperationException("The connection does not have a database name.")
        If fixedAssetId <= 0 Then Throw New ArgumentOutOfRangeException(NameOf(fixedAssetId))

        Return New Data_In(connection.User, Operation_Type.Get_Fixed_Asset_Depreciations) With {
            .Fixed_Asset_Depreciations_Data = New Fixed_Asset_Depreciations_Data_In With {
                .Database = connection.Database,
                .Prefix = prefix,
                .Fixed_Asset_ID = fixedAssetId,
                .From_Date = fromDate,
                .To_Date = toDate
            }
        }
    End Function

    ''' <summary>
    ''' Builds the request with BuildFixedAssetDepreciationsRequest, so the same checks apply, and
    ''' sends it on the default route.
    ''' </summary>
    Public Function GetFixedAssetDepreciations(connection As User_Connection, prefix As String, fixedAssetId As Integer,
                                              Optional fromDate As Date? = Nothing, Optional toDate As Date? = Nothing) As Data_Out
        Return Get_Data(BuildFixedAssetDepreciationsRequest(connection, prefix, fixedAssetId, fromDate, toDate))
    End Function

    ''' <summary>
    ''' Works on a deep clone, so the caller's object is never changed. If message is text wrapped
    ''' in {} or [], it is replaced by the parsed node; for example the text {"a":1} becomes a
    ''' nested object. Parse failures keep the string.
    ''' </summary>
    Public Function NormalizeJsonMessage(result As JsonObject) As JsonObject
        If result Is Nothing Then
            Return New JsonObject()
        End If

        Dim normalized As JsonObject = result.DeepClone().AsObject()
        Dim messageValue As String = ReadJsonStringValue(normalized, "message")
        If String.IsNullOrWhiteSpace(messageValue) Then
            Return normalized
        End If

        Dim trimmed As String = messageValue.Trim()
        ' Both ends must match the same bracket pair; text such as "{..." that does not end with
        ' "}" is left alone.
        If Not trimmed.StartsWith("{") OrElse Not trimmed.EndsWith("}") Then
            If Not trimmed.StartsWith("[") OrElse Not trimmed.EndsWith("]") Then
                Return normalized
            End If
        End If

        Try
            Dim parsed = JsonNode.Parse(trimmed)
            If parsed IsNot Nothing Then
                normalized("message") = parsed
            End If
        Catch
        End Try

        Return normalized
    End Function

    ''' <summary>
    ''' Returns Nothing for a missing source, a missing property, blank text or the text null in any
    ''' letter case. Non-string nodes come back as their JSON text.
    ''' </summary>
    Public Function ReadJsonStringValue(source As JsonObject, propertyName As String) As String
        If source Is Nothing Then
            Return Nothing
        End If

        Dim node = source(propertyName)
        If node Is Nothing Then
            Return Nothing
        End If

        Dim value As String = node.ToString()
        If String.IsNullOrWhiteSpace(value) OrElse String.Equals(value, "null", StringComparison.OrdinalIgnoreCase) Then
            Return Nothing
        End If

        Return value
    End Function

    ''' <summary>
    ''' Sends the requested count on the default route and reads the number from Message with CInt,
    ''' so non-numeric text throws InvalidCastException. A failed response throws with the server
    ''' message.
    ''' </summary>
    Public Function Get_UID(User As User, Optional Count As Integer = 1) As Integer
        Dim Data_In As New Data_In(User, Operation_Type.Get_UID) With {.UID_Data = New Get_UID_Data_In With {.Count = Count}}
        Dim Data_Out As Data_Out = Get_Data(Data_In)
        If Data_Out.Success Then
            Return CInt(Data_Out.Message)
        Else
            Throw New Exception($"Failed to get UID: {Data_Out.Message}")
        End If
    End Function

    ''' <summary>
    ''' No argument checks: a Nothing connection throws NullReferenceException here. The date is
    ''' sent as invariant-culture 24-hour text, maxItems is not clamped, and the request goes to the
    ''' connection's own server address.
    ''' </summary>
    Public Function GetMonitorCombined(connection As User_Connection, fromDate As Date, Optional maxItems As Integer = 240) As Data_Out
        Dim requestData = New Monitor_Combined_Data_In With {
            .Database = connection.Database,
            .From_Date = fromDate.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture),
            .Max_Items = maxItems
        }
        Return Get_Data(New Data_In(connection.User, Operation_Type.Get_Monitor_Combined) With {.Monitor_Combined_Data = requestData}, connection.Server_Address)
    End Function

End Module
