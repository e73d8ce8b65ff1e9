' Bundles the inputs for one request into a single object. The constructor fixes the caller's
' username, password and operation type once. Every other member is an independent read/write slot
' that starts as Nothing and holds whatever a caller assigns. No member reads or checks another,
' so nothing here links Operation_Type to which slots are filled. That pairing is left to the code
' that builds and reads instances. After construction, slots can be set in any order and any
' number of times, and readers must expect Nothing in any slot that was never assigned.
Imports System.Collections.Generic

Public Class Data_In
    ''' <summary>
    ''' Only the two strings are read from User, so later changes to that User object's properties
    ''' do not reach this instance. Operation_Type is recorded whether or not a user is given.
    ''' </summary>
    Sub New(User As User, Operation_Type As Operation_Type)
        ' Lets a request be built without a user. In that case Username and Password keep their
        ' default of Nothing instead of causing a null dereference on User.
        If User IsNot Nothing Then
            _Username = User.Username
            _Password = User.Password
        End If
        ' Assigned outside the If, so the operation type is kept even when User is Nothing.
        _Operation_Type = Operation_Type
    End Sub
    ''' <summary>
    ''' Backing field written only by the constructor, which fixes the username for the life of the
    ''' instance.
    ''' </summary>
    Private _Username As String
    ''' <summary>
    ''' Read-only, with no setter. To change the username, build a new Data_In.
    ''' </summary>
    Public ReadOnly Property Username() As String
        Get
            Return _Username
        End Get
    End Property
    ''' <summary>
    ''' Holds the password exactly as it came from User, with no transformation in this class.
    ''' </summary>
    Private _Password As String
    ''' <summary>
    ''' Read-only like Username. It returns Nothing when the constructor received no user.
    ''' </summary>
    Public ReadOnly Property Password() As String
        Get
            Return _Password
        End Get
    End Property
    ''' <summary>
    ''' Set only in the constructor. No later assignment in this class can make it disagree with the
    ''' payload slots, because the slots are never compared against it.
    ''' </summary>
    Private _Operation_Type As Operation_Type
    ''' <summary>
    ''' Exposes the operation type chosen at construction. The class never uses it to pick, require
    ''' or clear any payload property below.
    ''' </summary>
    Public ReadOnly Property Operation_Type() As Operation_Type
        Get
            Return _Operation_Type
        End Get
    End Property
    ''' <summary>
    ''' From here on each slot follows the same pattern: a private field with a public getter and
    ''' setter that store and return the value unchanged.
    ''' </summary>
    Private _Program_Code As String
    ''' <summary>
    ''' Plain string slot with no validation. Nothing, an empty string and any other text are all
    ''' stored and returned as given.
    ''' </summary>
    Public Property Program_Code() As String
        Get
            Return _Program_Code
        End Get
        Set(ByVal value As String)
            _Program_Code = value
        End Set
    End Property
    Private _Simple_String As String
    ''' <summary>
    ''' Another unvalidated string slot. It is separate from Program_Code, so setting one leaves the
    ''' other untouched.
    ''' </summary>
    Public Property Simple_String() As String
        Get
            Return _Simple_String
        End Get
        Set(ByVal value As String)
            _Simple_String = value
        End Set
    End Property
    ''' <summary>
    ''' Starts as Nothing rather than an empty list, so a caller must assign a List before calling
    ''' Add on what the getter returns.
    ''' </summary>
    Private _Tables_To_Read As List(Of Table_To_Read)
    ''' <summary>
    ''' The getter returns the stored List instance itself. Items added to or removed from the
    ''' returned list therefore change this object's contents directly, and assigning Nothing drops
    ''' the whole list.
    ''' </summary>
    Public Property Tables_To_Read() As List(Of Table_To_Read)
        Get
            Return _Tables_To_Read
        End Get
        Set(ByVal value As List(Of Table_To_Read))
            _Tables_To_Read = value
        End Set
    End Property
    ''' <summary>
    ''' Insert, update and delete slots are independent fields. Setting one does not clear the
    ''' others, so several can be populated at once, and the class does not choose among them.
    ''' </summary>
    Private _Insert_Data As Insert_Data
    Public Property Insert_Data() As Insert_Data
        Get
            Return _Insert_Data
        End Get
        Set(ByVal value As Insert_Data)
            _Insert_Data = value
        End Set
    End Property
    ''' <summary>
    ''' Same unvalidated get/set slot as Insert_Data. The setter accepts Nothing, which makes the
    ''' slot look unset again.
    ''' </summary>
    Private _Update_Data As Update_Data
    Public Property Update_Data() As Update_Data
        Get
            Return _Update_Data
        End Get
        Set(ByVal value As Update_Data)
            _Update_Data = value
        End Set
    End Property
    ''' <summary>
    ''' Third of the insert/update/delete trio. Whether it is read depends only on the consumer, not
    ''' on anything in this class.
    ''' </summary>
    Private _Delete_Data As Delete_Data
    Public Property Delete_Data() As Delete_Data
        Get
            Return _Delete_Data
        End Get
        Set(ByVal value As Delete_Data)
            _Delete_Data = value
        End Set
    End Property
    ''' <summary>
    ''' A second List-typed slot with the same rules as Tables_To_Read: it starts as Nothing and the
    ''' getter hands out the stored instance, so changes made through the getter are visible to
    ''' every later reader.
    ''' </summary>
    Private _Documents_Data As List(Of Document_Data_In)
    Public Property Documents_Data() As List(Of Document_Data_In)
        Get
            Return _Documents_Data
        End Get
        Set(ByVal value As List(Of Document_Data_In))
            _Documents_Data = value
        End Set
    End Property
    Private _New_User_Data As New_User_Data_In
    Public Property New_User_Data() As New_User_Data_In
        Get
            Return _New_User_Data
        End Get
        Set(ByVal value As New_User_Data_In)
            _New_User_Data = value
        End Set
    End Property
    ''' <summary>
    ''' Stored as a plain String with no parsing or checking here. Any meaning the text has is
    ''' decided by whoever reads it.
    ''' </summary>
    Private _Upload_To_Database As String
    Public Property Upload_To_Database() As String
        Get
            Return _Upload_To_Database
        End Get
        Set(ByVal value As String)
            _Upload_To_Database = value
        End Set
    End Property
    ''' <summary>
    ''' Object-typed slots like this one keep whatever value the setter last received. The class
    ''' adds no defaults, copies or null checks of its own.
    ''' </summary>
    Private _New_Connection_Data As New_Connection_Data_In
    Public Property New_Connection_Data() As New_Connection_Data_In
        Get
            Return _New_Connection_Data
        End Get
        Set(ByVal value As New_Connection_Data_In)
            _New_Connection_Data = value
        End Set
    End Property
    ''' <summary>
    ''' Each remaining slot has its own backing field. Assigning one never affects another, even
    ''' where the names suggest related operations.
    ''' </summary>
    Private _Create_Table_Data As Create_Table_Data
    Public Property Create_Table_Data() As Create_Table_Data
        Get
            Return _Create_Table_Data
        End Get
        Set(ByVal value As Create_Table_Data)
            _Create_Table_Data = value
        End Set
    End Property
    Private _Financial_Warrant_Data As Financial_Warrant_Data_In
    Public Property Financial_Warrant_Data() As Financial_Warrant_Data_In
        Get
            Return _Financial_Warrant_Data
        End Get
        Set(ByVal value As Financial_Warrant_Data_In)
            _Financial_Warrant_Data = value
        End Set
    End Property
    Private _Fixed_Asset_Depreciations_Data As Fixed_Asset_Depreciations_Data_In
    Public Property Fixed_Asset_Depreciations_Data() As Fixed_Asset_Depreciations_Data_In
        Get
            Return _Fixed_Asset_Depreciations_Data
        End Get
        Set(ByVal value As Fixed_Asset_Depreciations_Data_In)
            _Fixed_Asset_Depreciations_Data = value
        End Set
    End Property
    ''' <summary>
    ''' Reading any slot that was never set returns Nothing. Consumers need a null check before
    ''' using a member of the returned value.
    ''' </summary>
    Private _New_Invoices_Data As New_Invoices_Data
    Public Property New_Invoices_Data() As New_Invoices_Data
        Get
            Return _New_Invoices_Data
        End Get
        Set(ByVal value As New_Invoices_Data)
            _New_Invoices_Data = value
        End Set
    End Property
    Private _Get_Number_Data As Get_Number_Data_In
    Public Property Get_Number_Data() As Get_Number_Data_In
        Get
            Return _Get_Number_Data
        End Get
        Set(ByVal value As Get_Number_Data_In)
            _Get_Number_Data = value
        End Set
    End Property
    ''' <summary>
    ''' The property name Get_Client_States differs from its type name, Get_Client_States_Data_In.
    ''' Callers refer to it by the property name.
    ''' </summary>
    Private _Get_Client_States As Get_Client_States_Data_In
    Public Property Get_Client_States() As Get_Client_States_Data_In
        Get
            Return _Get_Client_States
        End Get
        Set(ByVal value As Get_Client_States_Data_In)
            _Get_Client_States = value
        End Set
    End Property
    Private _Uncensused_Quantities As Uncensused_Quantities_In
    Public Property Uncensused_Quantities() As Uncensused_Quantities_In
        Get
            Return _Uncensused_Quantities
        End Get
        Set(ByVal value As Uncensused_Quantities_In)
            _Uncensused_Quantities = value
        End Set
    End Property
    Private _Article_History_By_Year As Article_History_By_Year_Data_In
    Public Property Article_History_By_Year() As Article_History_By_Year_Data_In
        Get
            Return _Article_History_By_Year
        End Get
        Set(ByVal value As Article_History_By_Year_Data_In)
            _Article_History_By_Year = value
        End Set
    End Property
    Private _Article_History_Details As Article_History_Details_Data_In
    Public Property Article_History_Details() As Article_History_Details_Data_In
        Get
            Return _Article_History_Details
        End Get
        Set(ByVal value As Article_History_Details_Data_In)
            _Article_History_Details = value
        End Set
    End Property
    ''' <summary>
    ''' The third list slot follows the same rules as the others. It is Nothing until assigned, and
    ''' the getter returns the live list rather than a snapshot.
    ''' </summary>
    Private _Bank_Statement_Data As List(Of Bank_Statement_Data_In)
    Public Property Bank_Statement_Data() As List(Of Bank_Statement_Data_In)
        Get
            Return _Bank_Statement_Data
        End Get
        Set(ByVal value As List(Of Bank_Statement_Data_In))
            _Bank_Statement_Data = value
        End Set
    End Property
    Private _Census_Data As Census_Data_In
    Public Property Census_Data() As Census_Data_In
        Get
            Return _Census_Data
        End Get
        Set(ByVal value As Census_Data_In)
            _Census_Data = value
        End Set
    End Property
    ''' <summary>
    ''' Here the property shares its exact name with its type, Accountant_Client_States. Inside this
    ''' class the name in the As clause resolves to the type.
    ''' </summary>
    Private _Accountant_Client_States As Accountant_Client_States
    Public Property Accountant_Client_States() As Accountant_Client_States
        Get
            Return _Accountant_Client_States
        End Get
        Set(ByVal value As Accountant_Client_States)
            _Accountant_Client_States = value
        End Set
    End Property
    Private _Warehouse_Articles As Warehouse_Articles_Data_In
    Public Property Warehouse_Articles() As Warehouse_Articles_Data_In
        Get
            Return _Warehouse_Articles
        End Get
        Set(ByVal value As Warehouse_Articles_Data_In)
            _Warehouse_Articles = value
        End Set
    End Property
    Private _Transfer_Articles As Transfer_Articles_Data_In
    Public Property Transfer_Articles() As Transfer_Articles_Data_In
        Get
            Return _Transfer_Articles
        End Get
        Set(ByVal value As Transfer_Articles_Data_In)
            _Transfer_Articles = value
        End Set
    End Property
    ''' <summary>
    ''' The property is named UID_Data while its type is Get_UID_Data_In. Code that sets it must use
    ''' the property name shown here.
    ''' </summary>
    Private _UID_Data As Get_UID_Data_In
    Public Property UID_Data() As Get_UID_Data_In
        Get
            Return _UID_Data
        End Get
        Set(ByVal value As Get_UID_Data_In)
            _UID_Data = value
        End Set
    End Property
    Private _New_Company_Data As New_Company_Data_In
    Public Property New_Company_Data() As New_Company_Data_In
        Get
            Return _New_Company_Data
        End Get
        Set(ByVal value As New_Company_Data_In)
            _New_Company_Data = value
        End Set
    End Property
    Private _Coffee_Bill_Data As Coffee_Bill_Data_In
    Public Property Coffee_Bill_Data() As Coffee_Bill_Data_In
        Get
            Return _Coffee_Bill_Data
        End Get
        Set(ByVal value As Coffee_Bill_Data_In)
            _Coffee_Bill_Data = value
        End Set
    End Property
    Private _Article_Reservation_Data As Article_Reservation_Data_In
    Public Property Article_Reservation_Data() As Article_Reservation_Data_In
        Get
            Return _Article_Reservation_Data
        End Get
        Set(ByVal value As Article_Reservation_Data_In)
            _Article_Reservation_Data = value
        End Set
    End Property
    Private _Article_Reservation_List_Data As Article_Reservation_List_Data_In
    Public Property Article_Reservation_List_Data() As Article_Reservation_List_Data_In
        Get
            Return _Article_Reservation_List_Data
        End Get
        Set(ByVal value As Article_Reservation_List_Data_In)
            _Article_Reservation_List_Data = value
        End Set
    End Property
    ''' <summary>
    ''' Like Accountant_Client_States, this slot is named the same as its type. It is still an
    ''' ordinary get/set field with no behavior attached.
    ''' </summary>
    Private _Connect_Data As Connect_Data
    Public Property Connect_Data() As Connect_Data
        Get
            Return _Connect_Data
        End Get
        Set(ByVal value As Connect_Data)
            _Connect_Data = value
        End Set
    End Property
    Private _Update_User_Data As Update_User_Data
    Public Property Update_User_Data() As Update_User_Data
        Get
            Return _Update_User_Data
        End Get
        Set(ByVal value As Update_User_Data)
            _Update_User_Data = value
        End Set
    End Property
    Private _Update_Company_Data As Update_Company_Data
    Public Property Update_Company_Data() As Update_Company_Data
        Get
            Return _Update_Company_Data
        End Get
        Set(ByVal value As Update_Company_Data)
            _Update_Company_Data = value
        End Set
    End Property
    'Waiters
    Private _New_Waiter_Data As New_Waiter_Data
    ''' <summary>
    ''' The waiter-related slots below are independent of each other and of every earlier slot.
    ''' Setting them is no different from setting any other payload.
    ''' </summary>
    Public Property New_Waiter_Data() As New_Waiter_Data
        Get
            Return _New_Waiter_Data
        End Get
        Set(ByVal value As New_Waiter_Data)
            _New_Waiter_Data = value
        End Set
    End Property
    ''' <summary>
    ''' Accepts Nothing through the setter like every slot, so a caller can clear a previously
    ''' assigned value.
    ''' </summary>
    Private _Delete_Waiter_Connection_Data As Delete_Waiter_Connection_Data
    Public Property Delete_Waiter_Connection_Data() As Delete_Waiter_Connection_Data
        Get
            Return _Delete_Waiter_Connection_Data
        End Get
        Set(ByVal value As Delete_Waiter_Connection_Data)
            _Delete_Waiter_Connection_Data = value
        End Set
    End Property
    Private _Change_Waiter_Password_Data As Change_Waiter_Password_Data
    Public Property Change_Waiter_Password_Data() As Change_Waiter_Password_Data
        Get
            Return _Change_Waiter_Password_Data
        End Get
        Set(ByVal value As Change_Waiter_Password_Data)
            _Change_Waiter_Password_Data = value
        End Set
    End Property
    Private _Update_Waiter_Profile_Data As Update_Waiter_Profile_Data
    Public Property Update_Waiter_Profile_Data() As Update_Waiter_Profile_Data
        Get
            Return _Update_Waiter_Profile_Data
        End Get
        Set(ByVal value As Update_Waiter_Profile_Data)
            _Update_Waiter_Profile_Data = value
        End Set
    End Property
    Private _Is_Teacher_Data As Is_Teacher_Data
    Public Property Is_Teacher_Data() As Is_Teacher_Data
        Get
            Return _Is_Teacher_Data
        End Get
        Set(ByVal value As Is_Teacher_Data)
            _Is_Teacher_Data = value
        End Set
    End Property
    Private _New_To_Go_Article_Data As New_To_Go_Article_Data
    Public Property New_To_Go_Article_Data() As New_To_Go_Article_Data
        Get
            Return _New_To_Go_Article_Data
        End Get
        Set(ByVal value As New_To_Go_Article_Data)
            _New_To_Go_Article_Data = value
        End Set
    End Property
    ''' <summary>
    ''' Unset slots stay Nothing for the whole life of the instance, because no code in this class
    ''' assigns any payload field except through its own setter.
    ''' </summary>
    Private _Get_To_Go_Data As Get_To_Go_Data
    Public Property Get_To_Go_Data() As Get_To_Go_Data
        Get
            Return _Get_To_Go_Data
        End Get
        Set(ByVal value As Get_To_Go_Data)
            _Get_To_Go_Data = value
        End Set
    End Property
    Private _ToGo_Add_To_Cart_Data As ToGo_Add_To_Cart_Data
    Public Property ToGo_Add_To_Cart_Data() As ToGo_Add_To_Cart_Data
        Get
            Return _ToGo_Add_To_Cart_Data
        End Get
        Set(ByVal value As ToGo_Add_To_Cart_Data)
            _ToGo_Add_To_Cart_Data = value
        End Set
    End Property
    Private _Owner_Report_Data As Owner_Report_Data_In
    Public Property Owner_Report_Data() As Owner_Report_Data_In
        Get
            Return _Owner_Report_Data
        End Get
        Set(ByVal value As Owner_Report_Data_In)
            _Owner_Report_Data = value
        End Set
    End Property
    Private _Financial_Report_Data As Financial_Report_Data_In
    Public Property Financial_Report_Data() As Financial_Report_Data_In
        Get
            Return _Financial_Report_Data
        End Get
        Set(ByVal value As Financial_Report_Data_In)
            _Financial_Report_Data = value
        End Set
    End Property
    Private _Profit_Report_Data As Profit_Report_Data_In
    Public Property Profit_Report_Data() As Profit_Report_Data_In
        Get
            Return _Profit_Report_Data
        End Get
        Set(ByVal value As Profit_Report_Data_In)
            _Profit_Report_Data = value
        End Set
    End Property
    Private _Forex_Calculation_Data As Forex_Calculation_Data_In
    Public Property Forex_Calculation_Data() As Forex_Calculation_Data_In
        Get
            Return _Forex_Calculation_Data
        End Get
        Set(ByVal value As Forex_Calculation_Data_In)
            _Forex_Calculation_Data = value
        End Set
    End Property
    ''' <summary>
    ''' The property name Delete_ToGo_Card_Data differs from its type, Delete_ToGo_Card. Only the
    ''' property name is visible to callers.
    ''' </summary>
    Private _Delete_ToGo_Card_Data As Delete_ToGo_Card
    Public Property Delete_ToGo_Card_Data() As Delete_ToGo_Card
        Get
            Return _Delete_ToGo_Card_Data
        End Get
        Set(ByVal value As Delete_ToGo_Card)
            _Delete_ToGo_Card_Data = value
        End Set
    End Property
    Private _Place_Order_Data As Place_Order_Data
    Public Property Place_Order_Data() As Place_Order_Data
        Get
            Return _Place_Order_Data
        End Get
        Set(ByVal value As Place_Order_Data)
            _Place_Order_Data = value
        End Set
    End Property
    Private _Work_Order_Data As Work_Order_Data_In
    Public Property Work_Order_Data() As Work_Order_Data_In
        Get
            Return _Work_Order_Data
        End Get
        Set(ByVal value As Work_Order_Data_In)
            _Work_Order_Data = value
        End Set
    End Property
    ''' <summary>
    ''' Each slot here, like the rest, simply stores and returns whatever value was last assigned.
    ''' </summary>
    Private _Ai_Chat_Data As Ai_Chat_Data_In
    Public Property Ai_Chat_Data() As Ai_Chat_Data_In
        Get
            Return _Ai_Chat_Data
        End Get
        Set(ByVal value As Ai_Chat_Data_In)
            _Ai_Chat_Data = value
        End Set
    End Property
    Private _Ai_Rules_Data As Ai_Rules_Data_In
    Public Property Ai_Rules_Data() As Ai_Rules_Data_In
        Get
            Return _Ai_Rules_Data
        End Get
        Set(ByVal value As Ai_Rules_Data_In)
            _Ai_Rules_Data = value
        End Set
    End Property
    Private _Country_City_Data As Country_City_Data_In
    Public Property Country_City_Data() As Country_City_Data_In
        Get
            Return _Country_City_Data
        End Get
        Set(ByVal value As Country_City_Data_In)
            _Country_City_Data = value
        End Set
    End Property
    'Monitor
    Private _Coffee_Monitor_Data As Coffee_Monitor_Data_In
    ''' <summary>
    ''' Separate from Monitor_Combined_Data further down. The two are distinct fields with different
    ''' types, and neither refers to the other.
    ''' </summary>
    Public Property Coffee_Monitor_Data() As Coffee_Monitor_Data_In
        Get
            Return _Coffee_Monitor_Data
        End Get
        Set(ByVal value As Coffee_Monitor_Data_In)
            _Coffee_Monitor_Data = value
        End Set
    End Property
    'Remote Support
    Private _Remote_Support_Device As Remote_Support_Device_In
    Public Property Remote_Support_Device() As Remote_Support_Device_In
        Get
            Return _Remote_Support_Device
        End Get
        Set(ByVal value As Remote_Support_Device_In)
            _Remote_Support_Device = value
        End Set
    End Property
    ''' <summary>
    ''' Holds one value at a time. Assigning a new value replaces the old one, with no history kept.
    ''' </summary>
    Private _Remote_Support_Request As Remote_Support_Request_In
    Public Property Remote_Support_Request() As Remote_Support_Request_In
        Get
            Return _Remote_Support_Request
        End Get
        Set(ByVal value As Remote_Support_Request_In)
            _Remote_Support_Request = value
        End Set
    End Property
    'Monitor   
    Private _Monitor_Combined_Data As Monitor_Combined_Data_In
    ''' <summary>
    ''' The second monitor-related slot. It is independent of Coffee_Monitor_Data above, and either
    ''' can be set without the other.
    ''' </summary>
    Public Property Monitor_Combined_Data() As Monitor_Combined_Data_In
        Get
            Return _Monitor_Combined_Data
        End Get
        Set(ByVal value As Monitor_Combined_Data_In)
            _Monitor_Combined_Data = value
        End Set
    End Property
    Private _Hadisen_Data As Hadisen_Data_In
    Public Property Hadisen_Data() As Hadisen_Data_In
        Get
            Return _Hadisen_Data
        End Get
        Set(ByVal value As Hadisen_Data_In)
            _Hadisen_Data = value
        End Set
    End Property
    Private _Client_Subject_Data As Client_Subject_Data_In
    Public Property Client_Subject_Data() As Client_Subject_Data_In
        Get
            Return _Client_Subject_Data
        End Get
        Set(ByVal value As Client_Subject_Data_In)
            _Client_Subject_Data = value
        End Set
    End Property
    'Almanac
    Private _Almanac_School_Data As Almanac_School_Data_In
    Public Property Almanac_School_Data() As Almanac_School_Data_In
        Get
            Return _Almanac_School_Data
        End Get
        Set(ByVal value As Almanac_School_Data_In)
            _Almanac_School_Data = value
        End Set
    End Property
    Private _Almanac_Structure_Data As Almanac_Structure_Data_In
    Public Property Almanac_Structure_Data() As Almanac_Structure_Data_In
        Get
            Return _Almanac_Structure_Data
        End Get
        Set(ByVal value As Almanac_Structure_Data_In)
            _Almanac_Structure_Data = value
        End Set
    End Property
    'Feedback
    Private _Feedback_Ticket As Feedback_Ticket_Data_In
    ''' <summary>
    ''' Feedback_Ticket and Feedback_Message share the same type, Feedback_Ticket_Data_In, but use
    ''' separate backing fields. A value assigned to one is not visible through the other unless a
    ''' caller assigns it to both.
    ''' </summary>
    Public Property Feedback_Ticket() As Feedback_Ticket_Data_In
        Get
            Return _Feedback_Ticket
        End Get
        Set(ByVal value As Feedback_Ticket_Data_In)
            _Feedback_Ticket = value
        End Set
    End Property
    Private _Feedback_Message As Feedback_Ticket_Data_In
    ''' <summary>
    ''' Same type as Feedback_Ticket. Code reading it must choose this property by name, since the
    ''' type alone does not tell the two slots apart.
    ''' </summary>
    Public Property Feedback_Message() As Feedback_Ticket_Data_In
        Get
            Return _Feedback_Message
        End Get
        Set(ByVal value As Feedback_Ticket_Data_In)
            _Feedback_Message = value
        End Set
    End Property
    Private _Feedback_Filter As Feedback_Filter_Data_In
    ''' <summary>
    ''' Filter slot kept apart from the ticket and message slots. Setting it leaves both of those
    ''' unchanged.
    ''' </summary>
    Public Property Feedback_Filter() As Feedback_Filter_Data_In
        Get
            Return _Feedback_Filter
        End Get
        Set(ByVal value As Feedback_Filter_Data_In)
            _Feedback_Filter = value
        End Set
    End Property
    'Operator Action Log
    Private _Operator_Action_Log As Operator_Action_Log_Data_In
    Public Property Operator_Action_Log() As Operator_Action_Log_Data_In
        Get
            Return _Operator_Action_Log
        End Get
        Set(ByVal value As Operator_Action_Log_Data_In)
            _Operator_Action_Log = value
        End Set
    End Property
    Private _Operator_Action_Log_Filter As Operator_Action_Log_Filter_Data_In
    ''' <summary>
    ''' Kept separate from Operator_Action_Log. A request can carry a log entry, a filter, both or
    ''' neither, and nothing here enforces a choice.
    ''' </summary>
    Public Property Operator_Action_Log_Filter() As Operator_Action_Log_Filter_Data_In
        Get
            Return _Operator_Action_Log_Filter
        End Get
        Set(ByVal value As Operator_Action_Log_Filter_Data_In)
            _Operator_Action_Log_Filter = value
        End Set
    End Property
    'Salary Status Request
    Private _Salary_Status_Request As Salary_Status_Request_In
    ''' <summary>
    ''' A single-value slot of type Salary_Status_Request_In. It is Nothing until a caller assigns
    ''' it.
    ''' </summary>
    Public Property Salary_Status_Request() As Salary_Status_Request_In
        Get
            Return _Salary_Status_Request
        End Get
        Set(ByVal value As Salary_Status_Request_In)
            _Salary_Status_Request = value
        End Set
    End Property
    'Lot
    Private _Company_Lot_Settings As Company_Lot_Settings_Data_In
    ''' <summary>
    ''' The company-level lot slot, independent of the article-level one below.
    ''' </summary>
    Public Property Company_Lot_Settings() As Company_Lot_Settings_Data_In
        Get
            Return _Company_Lot_Settings
        End Get
        Set(ByVal value As Company_Lot_Settings_Data_In)
            _Company_Lot_Settings = value
        End Set
    End Property
    Private _Article_Lot_Settings As Article_Lot_Settings_Data_In
    Public Property Article_Lot_Settings() As Article_Lot_Settings_Data_In
        Get
            Return _Article_Lot_Settings
        End Get
        Set(ByVal value As Article_Lot_Settings_Data_In)
            _Article_Lot_Settings = value
        End Set
    End Property
    Private _Lot_Stock_Request As Lot_Stock_Request_Data_In
    ''' <summary>
    ''' The lot request slots from here to the end of the class are independent fields. A caller can
    ''' fill any subset of them, and nothing here limits a request to one lot operation.
    ''' </summary>
    Public Property Lot_Stock_Request() As Lot_Stock_Request_Data_In
        Get
            Return _Lot_Stock_Request
        End Get
        Set(ByVal value As Lot_Stock_Request_Data_In)
            _Lot_Stock_Request = value
        End Set
    End Property
    Private _Lot_Trace_Request As Lot_Trace_Request_Data_In
    Public Property Lot_Trace_Request() As Lot_Trace_Request_Data_In
        Get
            Return _Lot_Trace_Request
        End Get
        Set(ByVal value As Lot_Trace_Request_Data_In)
            _Lot_Trace_Request = value
        End Set
    End Property
    Private _Lot_Overview_Request As Lot_Overview_Request_Data_In
    Public Property Lot_Overview_Request() As Lot_Overview_Request_Data_In
        Get
            Return _Lot_Overview_Request
        End Get
        Set(ByVal value As Lot_Overview_Request_Data_In)
            _Lot_Overview_Request = value
        End Set
    End Property
    Private _Lot_Preview_Request As Lot_Preview_Request_Data_In
    Public Property Lot_Preview_Request() As Lot_Preview_Request_Data_In
        Get
            Return _Lot_Preview_Request
        End Get
        Set(ByVal value As Lot_Preview_Request_Data_In)
            _Lot_Preview_Request = value
        End Set
    End Property
    ''' <summary>
    ''' Stores whatever adjustment value is assigned, unchanged. Any checks on its contents happen
    ''' outside this class.
    ''' </summary>
    Private _Lot_Adjustment_Request As Lot_Adjustment_Request_Data_In
    Public Property Lot_Adjustment_Request() As Lot_Adjustment_Request_Data_In
        Get
            Return _Lot_Adjustment_Request
        End Get
        Set(ByVal value As Lot_Adjustment_Request_Data_In)
            _Lot_Adjustment_Request = value
        End Set
    End Property
    Private _Lot_User_Role_Request As Lot_User_Role_Request_Data_In
    ''' <summary>
    ''' The last slot follows the same rules as every other payload property. It starts as Nothing,
    ''' has no validation, and keeps the value most recently assigned.
    ''' </summary>
    Public Property Lot_User_Role_Request() As Lot_User_Role_Request_Data_In
        Get
            Return _Lot_User_Role_Request
        End Get
        Set(ByVal value As Lot_User_Role_Request_Data_In)
            _Lot_User_Role_Request = value
        End Set
    End Property
End Class
