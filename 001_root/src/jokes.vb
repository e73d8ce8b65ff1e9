''' <summary>
''' Defines plain output records: a table name with history items, two classes with identical
''' single-letter fields, and article history rows by year and in detail.
''' </summary>
Public Class Get_Client_State_Out
    Property Table As String
    Property Data As List(Of History_Item)
End Class

Public Class Uncensused_Quantities_Out

    Public Property I As Integer

    Public Property Q As Decimal

    Public Property F As Boolean

    Public Property T As String
End Class

''' <summary>
''' It has the same four property names and types as Uncensused_Quantities_Out, so values map one to
''' one between them.
''' </summary>
Public Class Uncensused_Quantity_Out

    Public Property I As Integer

    Public Property Q As Decimal

    Public Property F As Boolean

    Public Property T As String
End Class

''' <summary>
''' Data has no initializer and stays Nothing until it is assigned.
''' </summary>
Public Class Article_History_By_Year_Data_Out_Result
    Public Property Data As List(Of Article_History_By_Year_Data_Out_Item)
End Class

Public Class Article_History_By_Year_Data_Out_Item
    Public Property Type As String
    Public Property Year As Integer
    Public Property Quantity As Decimal
    Public Property Fiscal As Boolean
End Class

''' <summary>
''' Adds month, ids, prices and names to the by-year fields. UID, Client_ID, User_ID, Price and
''' Amount are nullable, while both dates are not.
''' </summary>
Public Class Article_History_Details_Data_Out_Item
    Public Property Type As String
    Public Property Year As Integer
    Public Property Month As Integer
    Public Property ID As Integer
    Public Property UID As Integer?
    Public Property Number As String
    ''' <summary>
    ''' Bracketed because Date is a Visual Basic keyword.
    ''' </summary>
    Public Property [Date] As Date
    Public Property Document_Date As Date
    Public Property Client_ID As Integer?
    Public Property User_ID As Integer?
    Public Property Quantity As Decimal
    Public Property Price As Decimal?
    Public Property Amount As Decimal?
    Public Property ClientName As String
    Public Property UserName As String
    Public Property Note As String
    Public Property Fiscal As Boolean
End Class
