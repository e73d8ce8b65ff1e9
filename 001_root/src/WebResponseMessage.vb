''' <summary>
''' Plain data classes with no behavior, only auto-properties. WebResponseMessage gathers many
''' optional result fields in one object, and each caller fills only the fields it needs. Nested
''' results go from DatabaseData to TableData to untyped rows, and DatabaseSettings holds MySetting
''' entries. Most book record classes use nullable fields, so a missing value stays Nothing instead
''' of becoming zero or a default date.
''' </summary>
Public Class WebResponseMessage
    Public Property Status As String
    Public Property Message As String
    Public Property User_Id As String
    Public Property User_Roles As List(Of UserRole)
    Public Property All_Databases As List(Of String)
    Public Property Active_Databases As List(Of String)
    Public Property Company_Ids As List(Of String)
    Public Property Total_Count As Integer
    Public Property Target_Tables As String()
    ''' <summary>
    ''' Each entry groups results per database, and each table's rows are held as untyped objects,
    ''' so rows of any shape fit.
    ''' </summary>
    Public Property Data_By_Database As List(Of DatabaseData)
    Public Property My_Settings As List(Of DatabaseSettings)
    Public Property Affected_Rows As Integer
    Public Property Inserted_Rows As Integer
    Public Property First_Insert_ID As Integer
    Public Property QR_Item As QR_Code
    Public Property User_Item As User
    Public Property Created_ID As Integer
    Public Property List_Strings As List(Of String)
    Public Property Table As String
    Public Property Count As Integer
    ''' <summary>
    ''' Typed As Object, so it holds any payload, and code that reads it must cast to the expected
    ''' type itself.
    ''' </summary>
    Public Property Data As Object
    Public Property Sql As String
    Public Property Database As String
    Public Property Tables As String()
    Public Property Book_Transfers As List(Of Book_Transfer)
    Public Property Book_Transfer_Items As List(Of Book_Transfer_Item)
    Public Property Involved_Users As List(Of User)

End Class

Public Class UserRole
    Public Property Id As Integer
    Public Property User_Id As Integer
    Public Property [Database] As String
    Public Property Tables As String
    Public Property Status As String
End Class


Public Class DatabaseData
    Public Property DatabaseName As String
    Public Property Tables As List(Of TableData)
End Class

Public Class TableData
    Public Property TableName As String
    ''' <summary>
    ''' Nothing here checks the element type, so one list may hold mixed row shapes.
    ''' </summary>
    Public Property Data As List(Of Object)
End Class

Public Class DatabaseSettings
    Public Property DatabaseName As String
    Public Property Settings As List(Of MySetting)
    Public Property DatabaseStatus As String
End Class

Public Class MySetting
    Public Property Id As Integer
    Public Property Section As String
    Public Property Key0 As String
    Public Property Value As String
    Public Property _Source_Database As String
    Public Property _Database_Status As String
End Class
'Create Book Received 
Public Class BookReceived
    Public Property id As Integer
    ''' <summary>
    ''' Integer? keeps "no value" (Nothing) apart from 0, while the non-nullable id defaults to 0
    ''' when unset.
    ''' </summary>
    Public Property book_id As Integer?
    Public Property quantity As Integer?
    ''' <summary>
    ''' Date? lets an unknown date stay Nothing instead of defaulting to Date.MinValue.
    ''' </summary>
    Public Property received_date As Date?
    Public Property _source_database As String
End Class
'Create BookLoan class 
Public Class BookLoan
    Public Property id As Integer
    Public Property book_id As Integer?
    Public Property user_id As Integer?
    Public Property loan_date As Date?
    Public Property due_date As Date?
    Public Property _source_database As String
End Class
'Create Book Returned class 
Public Class BookReturned
    Public Property id As Integer
    Public Property loan_id As Integer?
    Public Property return_date As Date?
    Public Property condition As String
    Public Property _source_database As String
End Class
'Create Book Paid 
Public Class BookPaid
    Public Property id As Integer
    Public Property book_id As Integer?
    ''' <summary>
    ''' Decimal keeps money amounts exact: 0.1 + 0.2 gives exactly 0.3, which Double does not.
    ''' </summary>
    Public Property amount As Decimal?
    Public Property payment_date As Date?
    Public Property _source_database As String
End Class
'Create Book Out
Public Class BookOut
    Public Property id As Integer
    Public Property book_id As Integer?
    Public Property out_date As Date?
    Public Property reason As String
    ''' <summary>
    ''' Like the other book records, each row carries the name of the database it came from.
    ''' </summary>
    Public Property _source_database As String
End Class
'Create Quote Response
Public Class QuoteResponse
    Public Property status As String
    Public Property content As String
    Public Property owner As String
    Public Property message As String
End Class
