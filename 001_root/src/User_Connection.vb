' Holds one user's link to a company database, along with company, role and map details, and reads
' data from that database in two ways. Get_Records sends a ReadData request for User through
' Zallavex_Module.Get_Data to Server_Address. Get_Single_JSON instead calls a get_data_in_json
' stored procedure over a direct MySQL connection. Get_Single_JSON and the default
' MySQLConnectionString property both ask Zallavex_Module for a forced local connection string
' first, and build their own only when none is returned. RequestLicense posts form data to a
' licensing endpoint and returns every outcome, including failures, as a WebResponseMessage.
Imports System.Net
Imports System.IO
Imports Newtonsoft.Json
Imports MySql.Data.MySqlClient

Public Class User_Connection
    ''' <summary>
    ''' Read only by MySQLConnectionString, and only when Server_Address is "localhost" and Local_IP
    ''' is set. True keeps "localhost", False switches to Local_IP, and Nothing leaves the choice to
    ''' IsConfiguredServerMachine.
    ''' </summary>
    Public Property ForceLocal As Boolean?
    Public Property ID As Integer
    Public Property Internal_ID As Integer
    Public Property User_ID As Integer

    <JsonProperty("warehouse_id")>
    Public Property Warehouse_ID As Integer?
    Public Property User As User
    Public Property Company_Row_ID As Integer?
    Public Property Company_ID As String
    Public Property Company As Company
    Public Property Transporter As Transporter

    <JsonConverter(GetType(BooleanJsonConverter))>
    Public Property User_OK As Boolean?

    <JsonConverter(GetType(BooleanJsonConverter))>
    Public Property Company_OK As Boolean?

    Public Property Role As User_Role
    Public Property Short_Name As String
    Public Property Server_Address As String
    Public Property Database As String
    Public Property Expire_Date As Date?
    Public Property Local_IP As String
    Public Property Archived As Boolean?
    Public Property [Public] As Boolean?
    Public Property Requested As Integer?
    Public Property Description As String
    Public Property Industry As Short?
    ''' <summary>
    ''' Json.NET builds the object before setting properties, so a deserialized connection whose
    ''' JSON lacks this value still gets Material.
    ''' </summary>
    Public Property Connection_Type As Connection_Company_Type? = Connection_Company_Type.Material
    Public Property Address As String
    Public Property City As String
    Public Property Country As String
    Public Property Phone As String
    Public Property Mail As String

    <JsonProperty("bank_amount")>
    Public Property Bank_Amount As Decimal

    <JsonProperty("hadisen_amount")>
    Public Property Hadisen_Amount As Decimal
    ''' <summary>
    ''' MySQLConnectionString uses built-in default credentials in place of either of these when it
    ''' is empty; Get_Single_JSON does not read them.
    ''' </summary>
    Public Property Database_Username As String
    Public Property Database_Password As String

    <JsonConverter(GetType(BooleanJsonConverter))>
    Public Property Cost As Short

    Public Property Map_X As Decimal
    Public Property Map_Y As Decimal

    Public Settings As System_Settings
    Public Property Common_Invoice_Items As Common_invoice_Items
    Public Property ManagedObjects As Managed_Objects
    Public Property Residents As Residents

    Public Property Logo As String
    ''' <summary>
    ''' Wraps the arguments in one Table_To_Read for this connection's Database and returns the Data
    ''' of the first table in the reply. When Success is false it returns the empty string, so the
    ''' caller receives no error detail.
    ''' </summary>
    Public Function Get_Records(Table_Name As String, Optional Filter As String = "", Optional Order_By As String = "", Optional Limit As String = "") As String
        Dim table As New Table_To_Read With {.Database_Name = Database, .Table_Name = Table_Name, .Filter = Filter, .Order = Order_By, .Limit = Limit}
        Dim result As Data_Out = Zallavex_Module.Get_Data(New Data_In(User, Operation_Type.ReadData) With {.Tables_To_Read = New List(Of Table_To_Read) From {table}}, Server_Address)
        If result.Success Then
            Return result.Tables_Data.Item(0).Data.ToString
        Else : Return ""
        End If
    End Function

    ''' <summary>
    ''' Gets a single JSON object representation of a table
    ''' </summary>
    ''' <param name="tableName">Name of the table to read</param>
    ''' <param name="filterCondition">Optional filter condition (SQL WHERE clause)</param>
    ''' <param name="orderCondition">Optional order condition (SQL ORDER BY clause)</param>
    ''' <param name="limitCondition">Optional limit condition (SQL LIMIT clause)</param>
    ''' <returns>JSON string representing table data</returns>
    Public Function Get_Single_JSON(tableName As String, Optional filterCondition As String = "", Optional orderCondition As String = "", Optional limitCondition As String = "", Optional database As String = "", Optional connectionString As String = "") As String
        Dim jsonResult As String = ""

        ' An empty database argument means this connection's own Database.
        If database = "" Then database = Me.Database

        ' A forced local string wins even over a connectionString the caller passed in. A caller's
        ' string is used only when no forced string exists.
        Dim forcedLocalConnectionString = Zallavex_Module.GetForcedLocalDatabaseConnectionString(database)
        If forcedLocalConnectionString IsNot Nothing Then
            connectionString = forcedLocalConnectionString
        End If

        If String.IsNullOrEmpty(connectionString) Then
            ' Built from Server_Address alone, so the Local_IP and ForceLocal redirection in
            ' MySQLConnectionString does not apply here.
            connectionString = $"Server={Me.Server_Address};Database={database};Uid=<db_user>;Pwd=<db_password>;"
        End If


        Try

            ' The procedure is qualified with this connection's Database whenever that is set,
            ' while the table can come from another schema. For example, Database "a" with
            ' database argument "b" calls a.get_data_in_json to read a table in b.
            Dim procedureDatabase = If(String.IsNullOrEmpty(Me.Database), database, Me.Database)
            jsonResult = ExecuteGetDataInJson(connectionString, $"{procedureDatabase}.get_data_in_json", database, tableName, filterCondition, orderCondition, limitCondition)
        Catch ex As Exception
            ' Any failure, such as opening the connection or running the procedure, is written to
            ' the console and turns into an empty result.
            Console.WriteLine($"Error: {ex.Message}")
            jsonResult = ""
        End Try

        Return jsonResult
    End Function

    ''' <summary>
    ''' Opens its own connection for one call, passes five input parameters and reads the single
    ''' JSON output parameter. Null conditions are sent as empty strings.
    ''' </summary>
    Private Function ExecuteGetDataInJson(connectionString As String, procedureName As String, database As String, tableName As String, filterCondition As String, orderCondition As String, limitCondition As String) As String

        Using connection As New MySqlConnection(connectionString)
            connection.Open()
            Using command As New MySqlCommand()
                command.Connection = connection
                command.CommandType = CommandType.StoredProcedure
                command.CommandText = procedureName
                command.Parameters.AddWithValue("@p_database_name", database)
                command.Parameters.AddWithValue("@p_table_name", tableName)
                command.Parameters.AddWithValue("@p_filter_condition", If(filterCondition, ""))
                command.Parameters.AddWithValue("@p_order_condition", If(orderCondition, ""))
                command.Parameters.AddWithValue("@p_limit_condition", If(limitCondition, ""))
                Dim outputParam As New MySqlParameter()
                outputParam.ParameterName = "@json_data"
                outputParam.MySqlDbType = MySqlDbType.JSON
                outputParam.Direction = ParameterDirection.Output
                command.Parameters.Add(outputParam)
                command.ExecuteNonQuery()
                ' The output is DBNull when the procedure leaves it NULL; that case, like a
                ' missing value, falls through to the empty string.
                If outputParam.Value IsNot Nothing AndAlso outputParam.Value IsNot DBNull.Value Then
                    Return outputParam.Value.ToString()
                End If
            End Using
        End Using
        Return ""
    End Function

    ''' <summary>
    ''' Default indexed property, so conn(True) gives the string for the shared global catalog and
    ''' conn(False) gives the one for this connection's own Database. With UseGlobal, the forced
    ''' local lookup uses the key "00_x" while the catalog becomes "xnet_00_x".
    ''' </summary>
    Default Public ReadOnly Property MySQLConnectionString(UseGlobal As Boolean) As String
        Get
            Dim forcedLocalConnectionString = Zallavex_Module.GetForcedLocalDatabaseConnectionString(If(UseGlobal, "00_x", Database))
            If forcedLocalConnectionString IsNot Nothing Then
                Return forcedLocalConnectionString
            End If

            ' The server comes from the ROOT_DB_SERVER environment variable or a fixed address,
            ' and a non-empty Server_Address then overrides both.
            Dim serverAddress = If(Environment.GetEnvironmentVariable("ROOT_DB_SERVER"), "203.0.113.10")
            Dim dbCatalog = Database
            If UseGlobal Then dbCatalog = "xnet_00_x"
            Dim dbUsername = If(Database_Username <> "", Database_Username, "<default_db_user>")
            Dim dbPassword = If(Database_Password <> "", Database_Password, "<default_db_password>")
            If Server_Address <> "" Then serverAddress = Server_Address
            ' For example, with Server_Address "localhost", Local_IP set and ForceLocal Nothing,
            ' the string keeps "localhost" only when this machine owns Local_IP; otherwise it
            ' targets Local_IP.
            If Server_Address = "localhost" AndAlso Local_IP <> "" Then
                If Not If(ForceLocal, IsConfiguredServerMachine()) Then
                    serverAddress = Local_IP
                End If
            End If
            ' Values are single-quoted in the connection string. Convert Zero Datetime makes the
            ' MySQL connector return zero dates as DateTime.MinValue instead of throwing.
            Return "server= '" & serverAddress & "';user id='" & dbUsername & "';database='" & dbCatalog & "';password='" & dbPassword & "';Convert Zero Datetime=True"
        End Get
    End Property

    ''' <summary>
    ''' True only when one of this host's IPv4 addresses, in text form, equals the trimmed Local_IP.
    ''' DNS lookup errors are swallowed and count as False.
    ''' </summary>
    Private Function IsConfiguredServerMachine() As Boolean
        If String.IsNullOrWhiteSpace(Local_IP) Then Return False

        Try
            Dim hostAddresses = Dns.GetHostAddresses(Dns.GetHostName())
            For Each hostAddress In hostAddresses
                If hostAddress.AddressFamily = Sockets.AddressFamily.InterNetwork AndAlso
                   String.Equals(hostAddress.ToString(), Local_IP.Trim(), StringComparison.OrdinalIgnoreCase) Then
                    Return True
                End If
            Next
        Catch ex As Exception
        End Try

        Return False
    End Function

    Public Function RequestLicense(Username As String, Password As String, Company_Id As String, Optional License_Type As String = "", Optional License_Period As String = "", Optional Modules As String = "", Optional Notes As String = "") As WebResponseMessage
        Dim Response As New WebResponseMessage()
        Dim jsonResponse As String = ""

        Try
            Dim url As String = "https://licensing.example/request_license.php"
            ' Every field is escaped, but EscapeDataString throws on Nothing. A missing Username,
            ' Password or Company_Id therefore ends in the general handler with status "error".
            Dim postData As String = $"user={Uri.EscapeDataString(Username)}&passw={Uri.EscapeDataString(Password)}&company_id={Uri.EscapeDataString(Company_Id)}&license_type={Uri.EscapeDataString(License_Type)}&license_period={Uri.EscapeDataString(License_Period)}&modules={Uri.EscapeDataString(Modules)}&notes={Uri.EscapeDataString(Notes)}"

            Dim request = DirectCast(WebRequest.Create(url), HttpWebRequest)
            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"

            Dim postBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(postData)
            request.ContentLength = postBytes.Length

            Using requestStream As Stream = request.GetRequestStream()
                requestStream.Write(postBytes, 0, postBytes.Length)
            End Using

            ' HttpWebRequest raises WebException for non-success HTTP statuses, so only success
            ' bodies are parsed here.
            Dim httpResponse = DirectCast(request.GetResponse(), HttpWebResponse)
            Using streamReader As New StreamReader(httpResponse.GetResponseStream())
                jsonResponse = streamReader.ReadToEnd()

                If Not String.IsNullOrEmpty(jsonResponse) Then
                    Try
                        ' A parsed reply replaces Response entirely, so its Status and Message
                        ' come from the server.
                        Response = JsonConvert.DeserializeObject(Of WebResponseMessage)(jsonResponse)
                    Catch ex As Exception
                        Response.Status = "error"
                        Response.Message = "Invalid response format: " & ex.Message
                        ' The raw body is kept in Data so an unparseable reply can still be
                        ' inspected.
                        Response.Data = jsonResponse
                    End Try
                Else
                    Response.Status = "error"
                    Response.Message = "Empty response from server"
                End If
            End Using

        Catch ex As WebException
            Response.Status = "error"
            ' A response exists here for HTTP error statuses. Its body's Message is used when it
            ' parses, and the status plus raw body is used when it does not.
            If ex.Response IsNot Nothing Then
                Using errorStreamReader As New StreamReader(ex.Response.GetResponseStream())
                    Dim errorResponse As String = errorStreamReader.ReadToEnd()
                    Try
                        Dim errorResponseObj = JsonConvert.DeserializeObject(Of WebResponseMessage)(errorResponse)
                        Response.Message = errorResponseObj.Message
                    Catch parseEx As Exception
                        Response.Message = "HTTP Error: " & ex.Status.ToString() & " - " & errorResponse
                    End Try
                End Using
            Else
                ' No response means the request never got an HTTP reply, as with name resolution
                ' or connection failures.
                Response.Message = "Network Error: " & ex.Message
            End If
        Catch ex As Exception
            Response.Status = "error"
            Response.Message = "Error: " & ex.Message
        End Try

        Return Response
    End Function

    Public ReadOnly Property Role_MK As String
        Get
            ' MagacionerStriktnoProdavac shares the Magacioner label, and any value not listed
            ' gets the unknown-role label instead of an exception.
            Select Case Role
                Case User_Role.Owner
                    Return "основач"
                Case User_Role.Direktor
                    Return "директор"
                Case User_Role.Manager
                    Return "менаџер"
                Case User_Role.Smenovoditel
                    Return "сменоводител"
                Case User_Role.Driver
                    Return "возач"
                Case User_Role.Servicer_Of_Electronics
                    Return "сервисер на ел. опрема"
                Case User_Role.Servicer
                    Return "сервисер"
                Case User_Role.Biletar
                    Return "билетар"
                Case User_Role.Prodavac_Na_Malo
                    Return "продавач на мало"
                Case User_Role.Prodava_Na_Golemo
                    Return "продавач на големо"
                Case User_Role.FinmathOperator
                    Return "книговодител - оператор"
                Case User_Role.FinmathStudent
                    Return "книговодител - студент"
                Case User_Role.FinmathAccounter
                    Return "книговодител"
                Case User_Role.Employee
                    Return "работник"
                Case User_Role.Teacher
                    Return "наставник"
                Case User_Role.Student
                    Return "ученик"
                Case User_Role.Parent
                    Return "родител"
                Case User_Role.Moderator
                    Return "модератор"
                Case User_Role.Operator
                    Return "оператор"
                Case User_Role.Waiter
                    Return "келнер"
                Case User_Role.FinmathOwner
                    Return "книговодител сопственик"
                Case User_Role.Magacioner
                    Return "магационер"
                Case User_Role.MagacionerStriktno
                    Return "магационер - стриктен мод"
                Case User_Role.Transporter
                    Return "бус книговодител"
                Case User_Role.MagacionerStriktnoProdavac
                    Return "магационер"
                Case Else
                    Return "непозната улога"
            End Select
        End Get
    End Property
End Class
