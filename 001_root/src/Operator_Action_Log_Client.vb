' Builds and sends operator action log requests: writing one entry, listing entries by filter, and
' fetching one entry by id. Each public function validates its arguments, wraps the payload in a
' Data_In tagged with an Operation_Type, and passes it to Get_Data with a server address. The
' Data_Out that Get_Data returns is handed back unchanged. Before sending, the write path fills
' the empty fields of the caller's entry with defaults from the connection, the entry assembly and
' the machine. Operator_Action_Log_Data_Out describes a log row as read back, with snake_case JSON
' names.
Imports System.Globalization
Imports System.Reflection

''' <summary>
''' Payload for one log write. The Category and ResultStatus initializers only apply to new objects,
''' so Write_Operator_Action_Log re-applies those defaults when a caller blanks them.
''' </summary>
Public Class Operator_Action_Log_Data_In
    Public Property EventUid As String
    Public Property OperationAt As String
    Public Property CompanyGuid As String
    Public Property CompanyDatabase As String
    Public Property SourceApp As String
    Public Property AppVersion As String
    Public Property MachineName As String
    Public Property Category As String = "general"
    Public Property ActionCode As String
    Public Property ActionTitle As String
    Public Property Description As String
    Public Property EntityType As String
    Public Property EntityId As String
    Public Property ReferenceNumber As String
    Public Property ResultStatus As String = "success"
    Public Property CorrelationUid As String
    Public Property SessionUid As String
    Public Property RelatedLogId As Long?
    Public Property Details As Object
End Class

''' <summary>
''' Filter shared by the list and get calls. Every field except Limit is optional, and Limit starts
''' at 200.
''' </summary>
Public Class Operator_Action_Log_Filter_Data_In
    Public Property LogId As Long?
    Public Property EventUid As String
    Public Property DateFrom As String
    Public Property DateTo As String
    Public Property CompanyGuid As String
    Public Property OperatorUserId As Integer?
    Public Property SourceApp As String
    Public Property Category As String
    Public Property ResultStatus As String
    Public Property Search As String
    Public Property BeforeId As Long?
    Public Property Limit As Integer = 200
End Class

''' <summary>
''' Properties with JsonProperty map snake_case keys. Id, Category, Description and Details have no
''' attribute and rely on Newtonsoft's case-insensitive name matching when deserializing.
''' </summary>
Public Class Operator_Action_Log_Data_Out
    Public Property Id As Long
    <Newtonsoft.Json.JsonProperty("event_uid")>
    Public Property Event_UID As String
    <Newtonsoft.Json.JsonProperty("created_at")>
    Public Property Created_At As String
    <Newtonsoft.Json.JsonProperty("operation_at")>
    Public Property Operation_At As String
    <Newtonsoft.Json.JsonProperty("operator_user_id")>
    Public Property Operator_User_ID As Integer
    <Newtonsoft.Json.JsonProperty("operator_username")>
    Public Property Operator_Username As String
    <Newtonsoft.Json.JsonProperty("operator_display_name")>
    Public Property Operator_Display_Name As String
    <Newtonsoft.Json.JsonProperty("company_guid")>
    Public Property Company_GUID As String
    <Newtonsoft.Json.JsonProperty("company_database")>
    Public Property Company_Database As String
    <Newtonsoft.Json.JsonProperty("company_name")>
    Public Property Company_Name As String
    <Newtonsoft.Json.JsonProperty("source_app")>
    Public Property Source_App As String
    <Newtonsoft.Json.JsonProperty("app_version")>
    Public Property App_Version As String
    <Newtonsoft.Json.JsonProperty("machine_name")>
    Public Property Machine_Name As String
    Public Property Category As String
    <Newtonsoft.Json.JsonProperty("action_code")>
    Public Property Action_Code As String
    <Newtonsoft.Json.JsonProperty("action_title")>
    Public Property Action_Title As String
    Public Property Description As String
    <Newtonsoft.Json.JsonProperty("entity_type")>
    Public Property Entity_Type As String
    <Newtonsoft.Json.JsonProperty("entity_id")>
    Public Property Entity_ID As String
    <Newtonsoft.Json.JsonProperty("reference_number")>
    Public Property Reference_Number As String
    <Newtonsoft.Json.JsonProperty("result_status")>
    Public Property Result_Status As String
    <Newtonsoft.Json.JsonProperty("correlation_uid")>
    Public Property Correlation_UID As String
    <Newtonsoft.Json.JsonProperty("session_uid")>
    Public Property Session_UID As String
    <Newtonsoft.Json.JsonProperty("related_log_id")>
    Public Property Related_Log_ID As Long?
    Public Property Details As Object
    <Newtonsoft.Json.JsonProperty("already_exists")>
    <Newtonsoft.Json.JsonConverter(GetType(BooleanJsonConverter))>
    Public Property Already_Exists As Boolean
End Class

Public Module Operator_Action_Log_Client

    ''' <summary>
    ''' All checks that throw come before any default is applied, so an invalid call leaves logEntry
    ''' untouched. Defaults are written into the caller's own object, so after the call its
    ''' EventUid, OperationAt and other blank fields hold the values that were sent.
    ''' </summary>
    Public Function Write_Operator_Action_Log(connection As User_Connection, logEntry As Operator_Action_Log_Data_In) As Data_Out
        If connection Is Nothing Then
            Throw New ArgumentNullException(NameOf(connection))
        End If

        If connection.User Is Nothing Then
            Throw New InvalidOperationException("The connection does not have an assigned user.")
        End If

        If logEntry Is Nothing Then
            Throw New ArgumentNullException(NameOf(logEntry))
        End If

        If String.IsNullOrWhiteSpace(logEntry.ActionCode) Then
            Throw New ArgumentException("ActionCode is required.", NameOf(logEntry))
        End If

        If String.IsNullOrWhiteSpace(logEntry.ActionTitle) Then
            Throw New ArgumentException("ActionTitle is required.", NameOf(logEntry))
        End If

        ' If the same logEntry object is reused for a retry, it keeps the EventUid generated on
        ' the first call, because that field is no longer blank.
        If String.IsNullOrWhiteSpace(logEntry.EventUid) Then
            logEntry.EventUid = Guid.NewGuid().ToString()
        End If

        If String.IsNullOrWhiteSpace(logEntry.OperationAt) Then
            ' Uses local time, not UTC. The invariant culture keeps digits and separators
            ' independent of the user's regional settings, and the pattern yields a 26-character
            ' string with microseconds.
            logEntry.OperationAt = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.ffffff", CultureInfo.InvariantCulture)
        End If

        If String.IsNullOrWhiteSpace(logEntry.CompanyGuid) Then
            ' Company and database values come from the connection only when the caller left them
            ' blank, so an explicit value overrides the connection.
            logEntry.CompanyGuid = connection.Company_ID
        End If

        If String.IsNullOrWhiteSpace(logEntry.CompanyDatabase) Then
            logEntry.CompanyDatabase = connection.Database
        End If

        If String.IsNullOrWhiteSpace(logEntry.SourceApp) Then
            logEntry.SourceApp = EntryApplicationName()
        End If

        If String.IsNullOrWhiteSpace(logEntry.AppVersion) Then
            ' EntryApplicationVersion can return an empty string, and that empty value is what
            ' gets sent.
            logEntry.AppVersion = EntryApplicationVersion()
        End If

        If String.IsNullOrWhiteSpace(logEntry.MachineName) Then
            logEntry.MachineName = Environment.MachineName
        End If

        ' Catches a caller that set Category to Nothing or whitespace after construction.
        If String.IsNullOrWhiteSpace(logEntry.Category) Then
            logEntry.Category = "general"
        End If

        If String.IsNullOrWhiteSpace(logEntry.ResultStatus) Then
            logEntry.ResultStatus = "success"
        End If

        Dim dataIn As New Data_In(connection.User, Operation_Type.Operator_Action_Log_Write) With {
            .Operator_Action_Log = logEntry
        }
        ' The write uses the connection's own Server_Address. The list and get functions instead
        ' take the address as an optional argument that defaults to an empty string.
        Return Get_Data(dataIn, connection.Server_Address)
    End Function

    Public Function List_Operator_Action_Logs(user As User, filter As Operator_Action_Log_Filter_Data_In, Optional serverAddress As String = "") As Data_Out
        If user Is Nothing Then
            Throw New ArgumentNullException(NameOf(user))
        End If

        Dim dataIn As New Data_In(user, Operation_Type.Operator_Action_Log_List) With {
            .Operator_Action_Log_Filter = If(filter, New Operator_Action_Log_Filter_Data_In())
        }
        Return Get_Data(dataIn, serverAddress)
    End Function

    Public Function Get_Operator_Action_Log(user As User, logId As Long, Optional serverAddress As String = "") As Data_Out
        If user Is Nothing Then
            Throw New ArgumentNullException(NameOf(user))
        End If

        ' Ids must be positive; zero or a negative id throws before any request is built.
        If logId <= 0 Then
            Throw New ArgumentOutOfRangeException(NameOf(logId))
        End If

        Dim dataIn As New Data_In(user, Operation_Type.Operator_Action_Log_Get) With {
            .Operator_Action_Log_Filter = New Operator_Action_Log_Filter_Data_In() With {
                .LogId = logId
            }
        }
        Return Get_Data(dataIn, serverAddress)
    End Function

    Private Function EntryApplicationName() As String
        ' GetEntryAssembly can return Nothing, for example under an unmanaged host. The
        ' null-conditional call then yields Nothing, and the name falls back to "unknown".
        Dim entryAssembly = Assembly.GetEntryAssembly()
        Return If(entryAssembly?.GetName().Name, "unknown")
    End Function

    Private Function EntryApplicationVersion() As String
        Dim entryAssembly = Assembly.GetEntryAssembly()
        ' Both the assembly and its Version can be Nothing, so each step is guarded and an empty
        ' string is returned instead.
        Return If(entryAssembly?.GetName().Version?.ToString(), "")
    End Function

End Module
