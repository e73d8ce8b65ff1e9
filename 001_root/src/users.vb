Imports Newtonsoft.Json
''' <summary>
''' Holds a list of User records and a shared helper that registers a new account through Get_Data
''' and then mails the new user.
''' </summary>
Public Class Users



    ''' <summary>
    ''' Assigning an empty list here means List is not Nothing after construction, so callers can
    ''' add to it straight away.
    ''' </summary>
    Sub New()
        List = New List(Of User)
    End Sub
    Private _List As List(Of Global.root.User)
    Public Property List As List(Of Global.root.User)
        Get
            Return _List
        End Get
        Set(value As List(Of Global.root.User))
            _List = value
        End Set
    End Property

    Sub Read()

    End Sub

    ''' <summary>
    ''' The language id is passed as a string and defaults to "1". Get_Data carries the registration
    ''' with no current user (Nothing) and an empty second argument.
    ''' </summary>
    Public Shared Function CreateNewUser(name As String, surname As String, username As String, password As String,
                             phone As String, email As String, Optional language_id As String = "1") As Data_Out
        Dim new_user_data As New New_User_Data_In With {
            .Name = name,
            .Surname = surname,
            .Username = username,
            .Password = password,
            .Phone = phone,
            .Email = email,
            .Language_ID = language_id
        }

        Dim Data_Out = Get_Data(New Data_In(Nothing, Operation_Type.Register_User) With {.New_User_Data = new_user_data}, "")
        ' A failed registration throws with the server's message, so callers get an exception
        ' instead of a Data_Out with Success set to False.
        If Data_Out.Success Then
            Dim user_result = Data_Out.New_User_Result
            ' A mail failure does not undo the registration. It is caught, Message is replaced
            ' with a text that includes the exception message, and the Data_Out is still returned
            ' with Success True.
            Try
                Send_Mail_New_User(email, name & " " & surname, user_result.Code, phone, email, username, password)
            Catch ex As Exception
                Data_Out.Message = "Корисникот е регистриран, но е-поштата не е испратена: " & ex.Message
            End Try
            Return Data_Out
        Else
            Throw (New Exception(Data_Out.Message))
        End If
    End Function
End Class
''' <summary>
''' Json.NET data object for one user. Some properties are mapped to snake_case JSON names by
''' attributes, and the rest use their own names.
''' </summary>
Public Class User
    Sub New()
    End Sub

    Public Property ID As Integer
    Public Property Is_Online As Boolean
    Public Property Name As String
    Public Property Surname As String
    Public Property PID As String
    Public Property Type As String
    Public Property Address As String
    Public Property City As String
    Public Property Country As String
    Public Property Phone As String
    Public Property EMail As String
    Public Property Code As String
    ''' <summary>
    ''' Deserialized through BooleanJsonConverter rather than the default boolean handling. Nothing
    ''' means no value was set.
    ''' </summary>
    <JsonConverter(GetType(BooleanJsonConverter))>
    Public Property Confirmed As Boolean?
    <JsonProperty("profile_picture")>
    Public Property Image_Data As String

    ''' <summary>
    ''' Starts empty. Get_Sales reads Connections(0), so at least one connection must be loaded
    ''' before that call.
    ''' </summary>
    Public Property Connections As List(Of User_Connection) = New List(Of User_Connection)

    Public Property Username As String
    Public Property Password As String
    Public Property Database As String
    <JsonProperty("warehouse_id")>
    Public Property Warehouse_ID As Integer?

    <JsonProperty("language_id")>
    Public Property Language_ID As Integer? = 1

    Public Property Is_Admin As Boolean

    <JsonConverter(GetType(BooleanJsonConverter))>
    Public Property Check_Cash As Boolean?
    Public Property Gross_Sallary As Decimal?
    Public Property Hourly_Sallary As Decimal?
    Public Property Work_Hours As Decimal?

    Public Property Contract_Number As String
    Public Property Contract_Place As String
    Public Property Contract_Date As Date?
    Public Property Comunity_Code As String
    Public Property Bank_Account As String
    ''' <summary>
    ''' Matches Type case-insensitively, and several spellings lead to the same member. Any
    ''' unmatched text returns the default UserType value. Type must not be Nothing, because ToLower
    ''' is called on it.
    ''' </summary>
    Public ReadOnly Property TypeX As UserType
        Get
            Select Case Type.ToLower
                Case "admin"
                    Return UserType.Admin
                Case "salesman"
                    Return UserType.Salesman
                Case "multi manager"
                    Return UserType.MultiManager
                Case "operator"
                    Return UserType.Operator
                Case "kafemoderator", "moderator"
                    Return UserType.Moderator
                Case "revizor", "revisor"
                    Return UserType.Revisor
                Case "minister"
                    Return UserType.Almanac_Minister
                Case "bibliotekar"
                    Return UserType.Almanac_Bibliotekar
                Case "transport_agency_saler"
                    Return UserType.Transport_Agency_Saler
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Covers fewer spellings than TypeX. For example, "moderator" maps to a member in TypeX but
    ''' returns Nothing here, as does any other unmatched type.
    ''' </summary>
    Public ReadOnly Property TypeXString As String
        Get
            Select Case Type.ToLower
                Case "admin"
                    Return "администратор"
                Case "salesman"
                    Return "продавач"
                Case "multi manager"
                    Return "мулти менаџер"
                Case "kafemoderator"
                    Return "кафе модератор"
                Case "revizor", "revisor"
                    Return "ревизор"
                Case "operator"
                    Return "оператор"
            End Select
        End Get
    End Property
    Property Role As Integer


    ''' <summary>
    ''' VB's &amp; treats Nothing as empty, so Name "Ana" with no Surname gives "Ana ".
    ''' </summary>
    Public ReadOnly Property Display_Name As String
        Get
            Return Name & " " & Surname
        End Get
    End Property

    Public Property Birthday As Date?

    ''' <summary>
    ''' Works with the credentials and first connection of U, not of this instance. It reads one
    ''' sales table and one sale-items table per calendar year in the range, then attaches each item
    ''' to the document with the same UID.
    ''' </summary>
    Public Function Get_Sales(ByVal U As User, ByVal From_Date As Date, ByVal To_Date As Date) As List(Of DocumentX)

        ' The table prefix comes from the warehouse. Warehouse_ID 7 becomes "007", so the prefix
        ' is "zz_007_" and the table is "zz_007_sales_2023". A Warehouse_ID of Nothing or 0 gives
        ' no prefix, so the table is "sales_2023".
        Dim company_id = If(U.Warehouse_ID, 0)
        Dim company_id_s = company_id.ToString("000")

        Dim xc = If(U.Warehouse_ID, 0) > 0
        Dim c = If(xc, $"zz_{company_id_s}_", "")

        Dim L As New List(Of DocumentX)
        Dim LI As New List(Of DocumentXItem)
        ' A range from 2022-11-01 to 2023-02-01 queries the 2022 and 2023 tables, each with the
        ' same full date filter. If From_Date's year is after To_Date's year, the loop does not
        ' run and an empty list is returned.
        For Y = From_Date.Year To To_Date.Year
            ' When deserialization yields Nothing, an empty list is added in its place, so L never
            ' receives Nothing.
            L.AddRange(If(JsonConvert.DeserializeObject(Of List(Of DocumentX))(Get_Data_From_Server(U.Username, U.Password, U.Connections(0).Database,
                                                                   $"{c}sales_{Y}",
                                                                   $"date between '{TimeToSql(From_Date)}' and '{TimeToSql(To_Date)}'", "", "")), New List(Of DocumentX)))

            LI.AddRange(If(JsonConvert.DeserializeObject(Of List(Of DocumentXItem))(Get_Data_From_Server(U.Username, U.Password, U.Connections(0).Database,
                                                                           $"{c}sale_items_{Y}",
                                                                           $"date between '{TimeToSql(From_Date)}' and '{TimeToSql(To_Date)}'", "", "")), New List(Of DocumentXItem)))
        Next
        ' Any exception while attaching, such as D.Items being Nothing, is ignored, and that
        ' document is returned without items.
        For Each D In L
            Try
                ' Each document scans the whole item list, so the cost grows with documents times
                ' items.
                D.Items.AddRange(LI.FindAll(Function(x) x.UID = D.UID).ToList)
            Catch ex As Exception

            End Try
        Next


        Return L
    End Function

    ''' <summary>
    ''' Accepts a different set of spellings than TypeX, such as "multimanager" and "multi_manager".
    ''' "kafeboss" and "accountant" also set Is_Admin to True on this instance, and no case sets it
    ''' back to False. Unmatched text returns the default UserType value.
    ''' </summary>
    Friend Function UserTypeFromString(ByVal S As String) As UserType
        Select Case S.ToLower
            Case "admin"
                Return UserType.Admin
            Case "operator", "kafeoperator"
                Return UserType.Operator
            Case "salesman"
                Return UserType.Salesman
            Case "multi manager", "multimanager", "multi_manager"
                Return UserType.MultiManager
            Case "revisor"
                Return UserType.Revisor
            Case "kafemoderator"
                Return UserType.Moderator
            Case "kafeboss"
                Is_Admin = True
                Return UserType.Boss
            Case "accountant"
                Is_Admin = True
                Return UserType.FinmathOperator
            Case "kontrolor"
                Return UserType.FinmathController
            Case "finmath_student"
                Return UserType.FinmathStudent
        End Select
    End Function

    ''' <summary>
    ''' Builds a comma-separated key=value list from this instance's filled properties. It inserts
    ''' that list as a users row in xnet_00_x, using the given credentials and this instance's
    ''' Database. It then optionally links the new user to a company.
    ''' </summary>
    Public Function Register_As_New(Username As String,
                               Password As String,
                               Optional Connect_To As String = "",
                               Optional User_OK As Boolean = False,
                               Optional Company_OK As Boolean = False,
                               Optional Role As User_Role = User_Role.None) As WebResponseMessage

        ' VB treats Nothing = "" as True, so both Nothing and empty fields become empty segments.
        ' This leaves adjacent commas, for example "name=Ana,,,,,,,,".
        Dim S_Name = If(Name = "", "", $"name={Name}")
        Dim S_Surname = If(Surname = "", "", $"surname={Surname}")
        Dim S_PID = If(PID = "", "", $"pid={PID}")
        Dim S_Address = If(Address = "", "", $"address={Address}")
        Dim S_City = If(City = "", "", $"city={City}")
        Dim S_Country = If(Country = "", "", $"country={Country}")
        Dim S_Phone = If(Phone = "", "", $"phone={Phone}")
        Dim S_Email = If(EMail = "", "", $"email={EMail}")

        ' Birthdays in or before the year 1900 are left out.
        Dim S_Birthday = If(Birthday Is Nothing OrElse Birthday.Value.Year <= 1900, "", $"birthday={FormatNullableDate(Birthday, "yyyy-MM-dd")}")

        Dim S_Language_ID = If(Language_ID Is Nothing, "", $"language_id={Language_ID}")

        ' Invariant culture writes 1234.5 as "1234.5", never "1234,5", which would add a comma
        ' inside the list. The salary and hours values only go into the connection row, not the
        ' users row.
        Dim S_Gross_Sallary = If(Gross_Sallary Is Nothing, "", $"gross_sallary={Gross_Sallary.Value.ToString(Globalization.CultureInfo.InvariantCulture)}")
        Dim S_Hourly_Sallary = If(Hourly_Sallary Is Nothing, "", $"hourly_sallary={Hourly_Sallary.Value.ToString(Globalization.CultureInfo.InvariantCulture)}")
        Dim S_Work_Hours = If(Work_Hours Is Nothing, "", $"working_hours={Work_Hours.Value.ToString(Globalization.CultureInfo.InvariantCulture)}")

        Dim S = $"{S_Name},{S_Surname},{S_PID},{S_Address},{S_City},{S_Country},{S_Phone},{S_Email},{S_Birthday},{S_Language_ID}"
        Dim User_Result = Insert_Into_Table_On_Server(Username, Password, Database, "xnet_00_x", "users", S)
        If User_Result.Status = "success" Then

            ' When Connect_To is not a valid GUID, the method throws even though the users row has
            ' already been inserted.
            If Connect_To <> "" Then
                If Main_Modul.IsValidGuid(Connect_To) Then
                    ' The role is written as its integer value, and the flags as 1 or 0. User_OK
                    ' True with Company_OK False gives "user_ok=1,company_ok=0".
                    Dim SS = $"user_id={User_Result.First_Insert_ID},company_id={Connect_To},user_ok={If(User_OK, 1, 0)},company_ok={If(Company_OK, 1, 0)},role={CInt(Role)},{S_Gross_Sallary},{S_Hourly_Sallary},{S_Work_Hours}"
                    Dim Connection_Result = Insert_Into_Table_On_Server(Username, Password, Database, "xnet_00_x", "user_connection", SS)
                    If Connection_Result.Status <> "success" Then
                        Throw New Exception($"User created, but connection failed: {Connection_Result.Message}{vbCrLf}")
                    End If
                Else
                    Throw New Exception($"Invalid company id format{vbCrLf}")
                End If
            End If
            Return User_Result
        Else
            ' A failed users insert returns Nothing instead of throwing, so callers must check the
            ' result before using it.
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Sends this user's ID and the code as JSON in Simple_String under the Confirm_Code operation,
    ''' so ID must be set before calling.
    ''' </summary>
    Public Function Confirm_User(ByVal ConfirmationCode As String) As Data_Out
        Dim New_Confirmation_Code_Data As New Confirm_Code_Data_In With {
             .ID = ID,
             .Code = ConfirmationCode
         }
        Return Get_Data(New Data_In(Me, Operation_Type.Confirm_Code) With {.Simple_String = New_Confirmation_Code_Data.ToJson}, "")
    End Function

End Class
