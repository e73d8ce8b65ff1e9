' Holds one document's header fields and its DocumentXItem rows, and derives every total by
' summing over Items, optionally filtered by a tax percent. Client and Resident lookups go through
' Parent_Documents.Parent_Connection.Company, creating the collection on first use and calling
' Read(False) on every access. Delete, ChangeClient, Archive, Unarchive and ChangeFiscal build
' table names from the parent's table names plus Year_Sufix, so Parent_Documents and the relevant
' date must be set first. Year_Sufix uses Document_Date for Revizia_Begin and Date for every other
' type, and Insert_Article switches on the same type test.
Imports MySql.Data.MySqlClient
Imports Newtonsoft.Json

Public Class DocumentX
    ''' <summary>
    ''' Back-reference through which every lookup and database call reaches the connection, company,
    ''' user and table names; while it is Nothing those members throw NullReferenceException.
    ''' </summary>
    Public Parent_Documents As DocumentXs


    Property Direction As Item_Direction
    ''' <summary>
    ''' Newtonsoft calls this protected parameterless constructor when deserializing, then fills the
    ''' properties by name.
    ''' </summary>
    <JsonConstructor>
    Protected Sub New()


    End Sub

    Public Sub New(Connection As User_Connection, Direction As Item_Direction)

    End Sub

    ''' <summary>
    ''' Starts as an empty list, so every sum below returns 0 for a document without rows.
    ''' </summary>
    Property Items As New List(Of DocumentXItem)
    Property UID As Integer?
    Property ID As Integer
    Property Number As Integer?
    Property UCD As String
    <JsonConverter(GetType(BooleanJsonConverter))>
    Property Fiscal As Boolean
    Property Warehouse As Warehouse
    Property Document_Number As String
    Property [Date] As DateTime?
    Property Document_Date As DateTime?
    Property Expire_Date As DateTime?
    Property Date_Run As DateTime?
    Property Date_Final As DateTime?

    Property By_Invoice As Integer?
    Property Client_ID As Integer?
    ''' <summary>
    ''' Each read creates Company.Clients if absent, calls Read(False), then matches Client_ID; a
    ''' Nothing Client_ID makes the comparison Nothing, which Find treats as False, so the result is
    ''' Nothing.
    ''' </summary>
    Public ReadOnly Property Client As Client
        Get
            If Me.Parent_Documents.Parent_Connection.Company.Clients Is Nothing Then
                Me.Parent_Documents.Parent_Connection.Company.Clients = New Clients(Me.Parent_Documents.Parent_Connection.Company)
            End If
            Me.Parent_Documents.Parent_Connection.Company.Clients.Read(False)
            Return Parent_Documents.Parent_Connection.Company.Clients.List.Find(Function(x) x.ID = Me.Client_ID)
        End Get
    End Property
    Public ReadOnly Property Client_Name As String
        Get
            ' Each reference to Client repeats the lookup and Read(False). The marker string is
            ' returned when no client matches; companies show Short_Name, persons show name and
            ' surname joined by a space.
            If Client Is Nothing Then Return "⚡︎"
            If Client.Is_Company Then
                Return Client.Short_Name
            Else
                Return Client.Person_Name & " " & Client.Person_Surname
            End If


        End Get
    End Property
    Property User_ID As Integer?

    Property Warrant_ID As Integer?
    Property Warrant_Number As Integer?
    Property Warrant_Date As Date?
    Property Account_Number As String
    Property Bank_Name As String

    Property Start_State As Decimal
    ReadOnly Property Incomings_Count As Integer
        Get
            ' Counts only rows with Incoming strictly above zero, while Incoming below sums every
            ' row, negatives included.
            Return Me.Items.FindAll(Function(x) x.Incoming > 0).Count

        End Get
    End Property
    ReadOnly Property Incoming As Decimal
        Get
            Return Me.Items.Sum(Function(x) x.Incoming)
        End Get
    End Property
    ReadOnly Property Outgoings_Count As Integer
        Get
            Return Me.Items.FindAll(Function(x) x.Outgoing > 0).Count
        End Get
    End Property
    ReadOnly Property Outgoing As Decimal
        Get
            Return Me.Items.Sum(Function(x) x.Outgoing)
        End Get
    End Property
    Property Final_State As Decimal

    Property Currency As Currency
    Property Currency_ID As Integer?
    ''' <summary>
    ''' Declared without a type, so it holds any Object; Amount_Rated converts it with CDec.
    ''' </summary>
    Property Currency_Rate
    Property Additional_Free_Cost As Decimal?
    Property Manual_Additional_Cost_Placement As Boolean?
    ReadOnly Property Resident As Resident
        Get

            ' Residents are matched on Client_ID, the same key Client uses, and the collection is
            ' re-read on each access.
            If Me.Parent_Documents.Parent_Connection.Company.Residents Is Nothing Then
                Me.Parent_Documents.Parent_Connection.Company.Residents = New Residents(Me.Parent_Documents.Parent_Connection, Nothing)
            End If
            Me.Parent_Documents.Parent_Connection.Company.Residents.Read(False)

            Return Me.Parent_Documents.Parent_Connection.Company.Residents.List.Find(Function(x) x.ID = Me.Client_ID)

        End Get
    End Property
    ReadOnly Property Resident_Name
        Get

            If Me.Resident Is Nothing Then Return "⚡︎"

            Return Me.Resident.Display_Name

        End Get
    End Property
    ''' <summary>
    ''' Multiplies Amount_Out(0) by CDec(Currency_Rate); for example 100 with a rate of 1.5 gives
    ''' 150. A Currency_Rate that CDec cannot convert lands in the Catch and yields Nothing.
    ''' </summary>
    ReadOnly Property Amount_Rated As Decimal?
        Get
            Dim Rate As Decimal = 1
            Try

                Rate = CDec(Currency_Rate)
                Return Me.Amount_Out(0) * Rate
            Catch ex As Exception
                Return Nothing

            End Try
        End Get
    End Property
    Property Statement_ID As Integer?
    Property Statement_Number As String
    Property Statement_Date As Date?
    Property Subject_ID As Integer?
    Property Subject_Type As Integer?
    Property Subject_Display_Name As String
    Property Status As String
    Property Systime As DateTime
    Property Edited As DateTime?
    Property PC_Name As String
    ''' <summary>
    ''' Percent 0 or Nothing gives the tax over all items as single tax times quantity. Any other
    ''' percent sums Tax_In_Amount of items whose Tax_In equals it, and items without Tax_In are
    ''' skipped.
    ''' </summary>
    ReadOnly Property Tax_In_Amount(Optional Percent As Decimal? = 0) As Decimal
        Get
            ' With Percent Nothing, Percent = 0 evaluates to Nothing, which If treats as False, so
            ' the Is Nothing test catches it. Example: two rows with single tax 2.5 and quantities
            ' 4 and 2 give 15.
            If Percent = 0 OrElse Percent Is Nothing Then
                Return Items.Sum(Function(x) x.Tax_In_Amount_Single * x.Quantity)
            End If

            Dim amount As Decimal = 0

            For Each x As DocumentXItem In Items
                If x.Tax_In Is Nothing Then Continue For
                ' The filtered path adds each row's Tax_In_Amount, whereas the unfiltered path
                ' multiplies Tax_In_Amount_Single by Quantity.
                If Percent = x.Tax_In Then amount += x.Tax_In_Amount
            Next
            Return amount

        End Get


    End Property

    ''' <summary>
    ''' A row counts when its Tax_Percent equals Percent; only if Tax_Percent is Nothing or
    ''' different is Tax_Out tested. The branches are exclusive, so a row is added at most once.
    ''' Example: Percent 18 with a row of Tax_Percent 8 and Tax_Out 18 counts via Tax_Out.
    ''' </summary>
    ReadOnly Property Amount_Out(Optional Percent As Decimal = 0) As Decimal
        Get
            If Percent = 0 Then
                Return Items.Sum(Function(x) x.Amount_Out)
            Else

                Dim Amount As Decimal = 0
                For Each x As DocumentXItem In Items
                    If x.Tax_Percent IsNot Nothing AndAlso Percent = x.Tax_Percent Then

                        Amount += x.Amount_Out
                    Else
                        If x.Tax_Out Is Nothing Then Continue For
                        If Percent = x.Tax_Out Then Amount += x.Amount_Out

                    End If
                Next

                Return Amount
            End If
        End Get
    End Property
    ReadOnly Property Amount_Out_Service As Decimal
        Get
            Return Items.FindAll(Function(x) x.Is_Service).Sum(Function(x) x.Amount_Out)
        End Get
    End Property
    ReadOnly Property Amount_Out_Material As Decimal
        Get
            Return Items.FindAll(Function(x) x.Is_Service = False).Sum(Function(x) x.Amount_Out)
        End Get
    End Property
    ReadOnly Property Amount_In(Optional Percent As Decimal = 0) As Decimal
        Get
            If Percent = 0 Then
                Return Items.Sum(Function(x) x.Amount_In)
            Else
                ' Rows whose Tax_In is Nothing are excluded rather than compared.
                Return Items.FindAll(Function(x) If(x.Tax_In Is Nothing, False, x.Tax_In = Percent)).Sum(Function(x) x.Amount_In)


            End If
        End Get
    End Property

    ReadOnly Property Amount_In As Decimal
        Get
            Return Items.Sum(Function(x) x.Amount_In)

        End Get
    End Property


    ReadOnly Property Amount_In_Base As Decimal
        Get
            ' Each row's Incoming_Base_Total is converted with CDec before summing.
            Return Me.Items.Sum(Function(x) CDec(x.Incoming_Base_Total))

        End Get
    End Property
    ReadOnly Property Price_Total As Decimal
        Get
            Return Items.Sum(Function(x) x.Price_Total)
        End Get
    End Property

    ''' <summary>
    ''' Per-instance private counter; Newtonsoft ignores non-public fields by default, so it is not
    ''' serialized.
    ''' </summary>
    Dim TempCounter As Integer = 0

    ''' <summary>
    ''' Returns 1, 2, 3 and so on, counting per document instance from 1.
    ''' </summary>
    Function GetTemp() As Integer
        TempCounter += 1
        Return TempCounter
    End Function


    ''' <summary>
    ''' Removes rows with this UID from both the items and stavki tables. With Year_Sufix the names
    ''' get the Year_Sufix text, so Document_Date for Revizia_Begin, or Date otherwise, must have a
    ''' value.
    ''' </summary>
    Sub Delete(Year_Sufix As Boolean)
        ' Table names here get no company Prefix. ID is passed as Nothing and UID as the key, so
        ' every row sharing the UID in both tables is targeted.
        Me.Parent_Documents.Parent_Connection.Company.Delete_Row(New List(Of String) From {Parent_Documents.Items_Table_Name & If(Year_Sufix, Me.Year_Sufix, ""),
                                         Parent_Documents.Stavki_Table_Name & If(Year_Sufix, Me.Year_Sufix, "")},
                                         Nothing, Me.UID)

    End Sub


    ''' <summary>
    ''' Nothing returns the total; any value matches Tax_Out only, ignoring Tax_Percent, which the
    ''' Decimal overload also checks.
    ''' </summary>
    ReadOnly Property Amount_Out(Percent As Decimal?) As Decimal
        Get
            If Percent Is Nothing Then
                Return Items.Sum(Function(x) x.Amount_Out)
            Else
                Return Items.FindAll(Function(x) If(x.Tax_Out Is Nothing, False, x.Tax_Out = Percent)).Sum(Function(x) x.Amount_Out)
            End If
        End Get
    End Property
    ReadOnly Property Amount_Out As Decimal
        Get
            Return Me.Items.Sum(Function(x) x.Amount_Out)
        End Get

    End Property

    Function ChangeClient(Client As Client) As Boolean

        ' Same client returns True without a database call. A Nothing Client throws here, and a
        ' Nothing Client_ID compares as Nothing and falls through to the update.
        If Me.Client_ID = Client.ID Then Return True

        Try
            ' Unlike Delete, these names carry Company.Prefix in front of the table name and
            ' Year_Sufix after it.
            Dim Items_Path As String = $"{Parent_Documents.Parent_Connection.Company.Prefix}{Parent_Documents.Items_Table_Name}{Year_Sufix}"
            Dim Stavki_Path As String = $"{Parent_Documents.Parent_Connection.Company.Prefix}{Parent_Documents.Stavki_Table_Name}{Year_Sufix}"

            ' Both tables are updated by UID in one Update_Tables call, and only Success decides
            ' the outcome.
            Dim Changed = Me.Parent_Documents.Parent_Connection.Company.Update_Tables(New List(Of String) From {Items_Path, Stavki_Path}, Nothing, Me.UID, New List(Of Insert_Pair) From {New Insert_Pair("client_id", Client.ID)}).Success

            ' The local Client_ID changes only after a successful update, so a failure leaves the
            ' object as it was and returns False.
            If Changed Then
                Me.Client_ID = Client.ID
                Return True
            End If
        Catch ex As Exception
            ' The new exception keeps only the message text and does not carry the original as its
            ' inner exception.
            Throw New Exception("Error changing client: " & vbNewLine & ex.Message)

        End Try

        Return False

    End Function

    ReadOnly Property Profit As Decimal
        Get
            Return Me.Items.Sum(Function(x) x.Profit)

        End Get

    End Property

    Function Insert_Article(Table_Name As String, Article As Article, Quantity As Decimal, Price_In As Decimal, Tax_In As Decimal, Price_Out As Decimal, Tax_Out As Decimal, Variations As String) As Data_Out
        ' Table_Name is used exactly as passed, so the caller supplies any year suffix. A Nothing
        ' Type compares as Nothing and takes the Else branch.
        If Me.Type = DocumentType.Revizia_Begin Then

            Dim List_Stavki As New List(Of Insert_Pair)

            List_Stavki.Add(New Insert_Pair("uid", Me.UID))
            List_Stavki.Add(New Insert_Pair("client_id", Me.Client_ID))
            List_Stavki.Add(New Insert_Pair("number", Me.Number))
            List_Stavki.Add(New Insert_Pair("document_number", Me.Document_Number))
            ' DateToSql receives the nullable Document_Date directly, while the other branch
            ' passes Date.Value.
            List_Stavki.Add(New Insert_Pair("document_date", DateToSql(Me.Document_Date)))
            List_Stavki.Add(New Insert_Pair("article_id", Article.ID))
            List_Stavki.Add(New Insert_Pair("quantity", Quantity))
            List_Stavki.Add(New Insert_Pair("price_in", Price_In))
            List_Stavki.Add(New Insert_Pair("tax_in", Tax_In))
            List_Stavki.Add(New Insert_Pair("price_out", Price_Out))
            List_Stavki.Add(New Insert_Pair("tax_out", Tax_Out))
            List_Stavki.Add(New Insert_Pair("user_id", Me.Parent_Documents.Parent_Connection.User.ID))
            List_Stavki.Add(New Insert_Pair("fiscal", If(Me.Fiscal, 1, 0)))
            List_Stavki.Add(New Insert_Pair("pc_name", ""))

            List_Stavki.Add(New Insert_Pair("variations", Variations))


            Dim Insert As New Insert_Data With {.Database = Me.Parent_Documents.Parent_Connection.Database, .Table = Table_Name, .List = List_Stavki}

            Return Get_Data(New Data_In(Me.Parent_Documents.Parent_Connection.User, Operation_Type.Insert) With {.Insert_Data = Insert}, Me.Parent_Documents.Parent_Connection.Server_Address)

        Else

            ' For other types Price_In, Tax_In and Variations are not written, and Tax_Out is
            ' stored in the tax_percent column.
            Dim List_Stavki As New List(Of Insert_Pair)

            List_Stavki.Add(New Insert_Pair("uid", Me.UID))
            List_Stavki.Add(New Insert_Pair("client_id", Me.Client_ID))
            List_Stavki.Add(New Insert_Pair("number", Me.Number))
            List_Stavki.Add(New Insert_Pair("article_id", Article.ID))
            List_Stavki.Add(New Insert_Pair("quantity", Quantity))
            List_Stavki.Add(New Insert_Pair("price_out", Price_Out))
            List_Stavki.Add(New Insert_Pair("tax_percent", Tax_Out))
            List_Stavki.Add(New Insert_Pair("user_id", Me.Parent_Documents.Parent_Connection.User.ID))
            List_Stavki.Add(New Insert_Pair("fiscal", If(Me.Fiscal, 1, 0)))
            List_Stavki.Add(New Insert_Pair("pc_name", ""))
            ' Date.Value throws InvalidOperationException when Date is Nothing, before anything is
            ' sent.
            List_Stavki.Add(New Insert_Pair("date", DateToSql(Me.Date.Value)))
            Dim Insert As New Insert_Data With {.Database = Me.Parent_Documents.Parent_Connection.Database, .Table = Table_Name, .List = List_Stavki}
            ' The Data_Out from Get_Data is returned as is, so the caller checks the insert's
            ' result.
            Return Get_Data(New Data_In(Me.Parent_Documents.Parent_Connection.User, Operation_Type.Insert) With {.Insert_Data = Insert}, Me.Parent_Documents.Parent_Connection.Server_Address)

        End If


    End Function
    ''' <summary>
    ''' The Revizia_Begin test matches the one in Insert_Article. Example: a Date in year N gives
    ''' "_N". Reading .Value on a Nothing date throws InvalidOperationException.
    ''' </summary>
    ReadOnly Property Year_Sufix As String
        Get
            Dim Sufix As String
            If Type = DocumentType.Revizia_Begin Then

                If Me.Document_Date.Value.Year > 0 Then Sufix = "_" & Me.Document_Date.Value.Year.ToString Else Sufix = ""


            Else
                If [Date].Value.Year > 0 Then Sufix = "_" & [Date].Value.Year.ToString Else Sufix = ""

            End If
            Return Sufix


        End Get
    End Property
    ''' <summary>
    ''' Read and written through BooleanJsonConverter, like Fiscal.
    ''' </summary>
    <JsonConverter(GetType(BooleanJsonConverter))>
    Property Archived As Boolean?
    Property Archived_User_ID As Integer?
    ReadOnly Property Archived_By As Staff_Unit
        Get
            Return Nothing
        End Get
    End Property
    ReadOnly Property Archived_User_Name As String
        Get
            Return ""


        End Get
    End Property
    Property Archived_Time As DateTime?
    Property Archived_PC_Name As String
    ''' <summary>
    ''' Declared without a return type, so it returns Success boxed as Object. Only the items table
    ''' is updated, keyed by ID with UID passed as Nothing.
    ''' </summary>
    Function Archive()
        Dim Items As String = $"{Me.Parent_Documents.Items_Table_Name}{Me.Year_Sufix}"


        ' One local timestamp feeds both the stored column, formatted yyyy-MM-dd HH:mm:ss, and
        ' Archived_Time, so the two agree.
        Dim Archive_Time As DateTime = Date.Now
        Dim PC_Name As String = System.Environment.MachineName
        Dim Data = Me.Parent_Documents.Parent_Connection.Company.Update_Tables(
            New List(Of String) From {Items},
            Me.ID, Nothing, New List(Of Insert_Pair) From {
                New Insert_Pair("archived", 1),
                New Insert_Pair("archived_user_id", Me.Parent_Documents.Parent_Connection.User.ID),
                New Insert_Pair("archived_time", Archive_Time.ToString("yyyy-MM-dd HH:mm:ss")),
                New Insert_Pair("archived_pc_name", PC_Name)})


        ' These local fields are set whatever Data.Success reports, so check the return value
        ' before trusting them.
        Me.Archived = True
        Me.Archived_User_ID = Me.Parent_Documents.Parent_Connection.User.ID
        Me.Archived_Time = Archive_Time
        Me.Archived_PC_Name = PC_Name


        Return Data.Success

    End Function
    ''' <summary>
    ''' Clears the same four columns Archive sets, by ID on the items table only, and resets the
    ''' local fields regardless of Success.
    ''' </summary>
    Function Unarchive() As Boolean

        Dim Items As String = $"{Me.Parent_Documents.Items_Table_Name}{Me.Year_Sufix}"

        Dim Data = Me.Parent_Documents.Parent_Connection.Company.Update_Tables(
            New List(Of String) From {Items},
            Me.ID, Nothing, New List(Of Insert_Pair) From {
                New Insert_Pair("archived", 0),
                New Insert_Pair("archived_user_id", Nothing),
                New Insert_Pair("archived_time", Nothing),
                New Insert_Pair("archived_pc_name", Nothing)})

        Me.Archived = False
        Me.Archived_User_ID = Nothing
        Me.Archived_Time = Nothing
        Me.Archived_PC_Name = Nothing


        Return Data.Success

    End Function

    Public Sub ReloadItems()

    End Sub

    Public Sub ChangeFiscal(NewValue As Boolean)
        ' _Fiscal is the compiler-generated backing field of the auto-property Fiscal, so this
        ' assigns the value directly.
        _Fiscal = NewValue
        Dim Articles As String = $"{Me.Parent_Documents.Items_Table_Name}{Me.Year_Sufix}"
        Dim Stavki As String = $"{Me.Parent_Documents.Stavki}{Me.Year_Sufix}"
    End Sub

    ''' <summary>
    ''' Returns Object: the Decimal sum normally, or DBNull.Value if any exception occurs, so
    ''' callers must handle both.
    ''' </summary>
    Function Tax_Out_Amount()
        Try
            Return Me.Items.Sum(Function(x) x.Tax_Out_Single * x.Quantity)
        Catch ex As Exception
            Return DBNull.Value

        End Try
    End Function
    Function Tax_Out_Amount(Tax_Percent As Decimal)
        Try
            ' A row matches when Tax_Out or Tax_Percent equals Tax_Percent; a Nothing value counts
            ' as no match, and each matching row adds Tax_Out_Single times Quantity.
            Return Me.Items.FindAll(Function(x) If(x.Tax_Out Is Nothing, False, x.Tax_Out = Tax_Percent) OrElse If(x.Tax_Percent Is Nothing, False, x.Tax_Percent = Tax_Percent)).Sum(Function(x) x.Tax_Out_Single * x.Quantity)

        Catch ex As Exception
            Return DBNull.Value
        End Try
    End Function

    ReadOnly Property Pass_Filter(Filter As String) As Boolean
        Get


            Return False

        End Get
    End Property
    Property Type_ID As Integer?
    ''' <summary>
    ''' Nullable; Year_Sufix and Insert_Article treat Nothing like any non-Revizia_Begin type and
    ''' read Date.
    ''' </summary>
    Property Type As DocumentType?
    Property Note As String
    Property Forex_Note As String
    Property Invoice_Type As InvoiceType
    Property EInvoice_Status As String
    Property EInvoice_Euid As String
    Property EInvoice_Qr_Link As String
    Property EInvoice_Tax_Indicator As String
    Property EInvoice_Payment_Code As String
    Property EInvoice_Delivery_Date As DateTime?
    Property EInvoice_Turnover_Date As DateTime?
    Property EInvoice_Period_From As DateTime?
    Property EInvoice_Period_To As DateTime?
    Property EInvoice_Reference_Type As String
    Property EInvoice_Reference_Number As String
    Property EInvoice_Reference_Date As DateTime?
    Property EInvoice_Reference_Euid As String
    Property EInvoice_Correction_Reason As String
    Property EInvoice_Advance_Date As DateTime?
    Property EInvoice_Advance_Amount As Decimal?
    Property EInvoice_Advance_Description As String

    Public Property User As User

    Property Selected As Boolean


    Property Tax_Free As Boolean?
End Class
