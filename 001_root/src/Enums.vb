' The enums the project's classes name. Values that travel as numbers (to the data service, the
' database or 003) keep the numbers their callers send, compare or store.
' Operation_Type 2 to 40 (ReadData to Operator_Action_Log_List) and User_Role 4 to 22, 26 and 27
' have no number where the code names them: they are numbered here in order and may differ from the service's.

''' <summary>
''' The request kind sent in Data_In. Login sends 1 (201 for a teacher) as a plain number; 003
''' reads 81, 140 and 310 to 315 from the envelope.
''' </summary>
Public Enum Operation_Type
    ReadData = 2
    ReadDocuments
    ReadEmploeyees
    Insert
    Update
    Delete
    Create_Table
    Register_User
    Update_User
    Confirm_Code
    New_Accountant_Connection
    Register_Data
    Register_Data_Lot
    Register_Incoming
    Register_Lot_Incoming
    Register_Invoices
    Register_Invoices_Lot
    Register_Coffee_Bill
    Get_Number
    Get_UID
    Get_Client_States
    Get_Accountant_Client_States
    Get_Uncensused_Quantities
    Get_Warehouse_Articles
    Transfer_Articles
    Get_Fixed_Asset_Depreciations
    Get_Article_Reservations
    Article_Reservation
    Get_Article_Lot_Stock
    Get_Lot_Overview
    Get_Monitor_Combined
    Coffee_Monitor
    Country_City_Structure
    Client_Subjects_Read
    Transporter_Numbers
    Finmath_Salary_Status_List
    Operator_Action_Log_Write
    Operator_Action_Log_Get
    Operator_Action_Log_List
    Update_Company = 81
    Feedback_Ticket_Create = 310
    Feedback_Ticket_List = 311
    Feedback_Ticket_Get = 312
    Feedback_Ticket_Message_Create = 313
    Feedback_Ticket_Message_List_Read = 315
End Enum

''' <summary>
''' A user's role in one connection (user_connection.role). 1 to 3 manage an institution, 23 to 25
''' are teacher, student and parent, as 003's contracts check them.
''' </summary>
Public Enum User_Role
    None = 0
    Owner = 1
    Direktor = 2
    Manager = 3
    Smenovoditel = 4
    Driver = 5
    Servicer_Of_Electronics = 6
    Servicer = 7
    Biletar = 8
    Prodavac_Na_Malo = 9
    Prodava_Na_Golemo = 10
    FinmathOperator = 11
    FinmathStudent = 12
    FinmathAccounter = 13
    Employee = 14
    Moderator = 15
    [Operator] = 16
    Waiter = 17
    FinmathOwner = 18
    Magacioner = 19
    MagacionerStriktno = 20
    Transporter = 21
    MagacionerStriktnoProdavac = 22
    Teacher = 23
    Student = 24
    Parent = 25
    LotAdmin = 26
    LotOperator = 27
End Enum

''' <summary>
''' Read from User.Type by User.TypeX; an unknown type gives 0, which is no member.
''' </summary>
Public Enum UserType
    Admin = 1
    Salesman
    MultiManager
    [Operator]
    Moderator
    Revisor
    Boss
    FinmathOperator
    FinmathController
    FinmathStudent
    Almanac_Minister
    Almanac_Bibliotekar
    Transport_Agency_Saler
End Enum

''' <summary>Stored in lot_role; rows with another number are skipped.</summary>
Public Enum Lot_User_Role
    Admin = 1
    OperatorRole = 2
End Enum

Public Enum DateCardPickerFocusMode
    FocusableEditable
    FocusableReadOnly
    NonFocusable
End Enum

Public Enum AskResult
    Не = 0
    Да = 1
End Enum

Public Enum ButtonXVariant
    Normal
    MainButton
    Negative
End Enum

Public Enum SubAccountType
    None = 0
    Clients
    BankAccounts
    Taxes
    BasicAssets
    BasicAssetsDepreciation
    HumanResources
    Articles
    PLT
    IncomingDocument
    OutgoingInvoice
End Enum

''' <summary>One member for each KontenPlanTables table.</summary>
Public Enum Account_Plan_Type
    Standard = 0
    AnalitickiSkolski = 1
    Bucetarski = 2
End Enum

''' <summary>0 takes the parent accountant's plan, as Warrant_Items reads it.</summary>
Public Enum Konten_Plan_Source
    Accountant = 0
End Enum

''' <summary>The name Warrants compares Konten_Plan_Source with; Company is 0, the parent accountant's plan.</summary>
Public Enum Konten_Plan_Source_Enum
    Company = 0
End Enum

''' <summary>The gender codes BusTicket stores: 1 none, 2 male, 3 female, 4 child.</summary>
Public Enum GenderType
    None = 1
    Male = 2
    Female = 3
    Kid = 4
End Enum

''' <summary>The age codes of BusTicket.Age_Name.</summary>
Public Enum PatnikVozrast
    Vozrasen = 0
    Dete = 1
    Student = 2
    Invalid = 3
End Enum

Public Enum Ticket_Type
    Normal = 0
    EdenPravec = 1
    Povratna = 2
    Rezervacija = 3
    Refund = 4
    D_Relation = 5
End Enum

''' <summary>The incoming document types; IncomingArchiveDocumentRow reads 20 as ПЛТ and 22 as Девизна.</summary>
Public Enum DocumentType
    None = 0
    Revizia_Begin = 10
    IncomingInvoice_PLT = 20
    IncomingInvoiceForeign = 22
End Enum

Public Enum SalesPrintDocumentKind
    Invoice
    Bill
    DeliveryNote
End Enum

Public Enum InvoiceType
    Invoice = 0
    Avance
    Proforma
    Cash
    CreditNote
    DebitNote
End Enum

Public Enum TaxType
    None = 0
End Enum

Public Enum Item_Direction
    Incoming
End Enum

Public Enum Payment_Method
    None = 0
End Enum

Public Enum SalaryMonthState
    None = 0
    Empty
    Preparation
    Uploaded
    MissingPastMonth
End Enum

Public Enum MpinXmlProfile
    FileSubmission
    WebService
End Enum

Public Enum Client_Subject_Type
    Building = 1
    Vehicle = 2
    Equipment = 3
End Enum

Public Enum DataSourceType
    MySQL = 0
    x1_can_be_any = 1
    JSON = 2
    MSSQL = 3
End Enum

Public Enum CountryCode
    Macedonia = 0
End Enum

Public Enum ActiveStatus
    All = 0
    Active
    Archived
End Enum

Public Enum GroupedExpenses
    WithGroup = 1
    WithoutGroup = 2
End Enum

Public Enum Konto_Sema_Type
    None = 0
End Enum

Public Enum Connection_Company_Type
    Material = 0
End Enum

Public Enum Nalog_Direction
    None = 0
End Enum

''' <summary>The sub_type labels Financial_Expense_Groups gives: 1 employees, 2 clients.</summary>
Public Enum Financial_Expense_Group_Type
    Employees = 1
    Clients = 2
End Enum

Public Enum Get_Data_Result_Status
    None = 0
End Enum

''' <summary>The "main on enter" setting; a NULL value reads as 0.</summary>
Public Enum OnEnter
    None = 0
End Enum
