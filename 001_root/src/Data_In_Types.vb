''' <summary>
''' One table for a ReadData request. Blank Filter, Order and Limit read the whole table.
''' </summary>
Public Class Table_To_Read
    Public Property Database_Name As String
    Public Property Table_Name As String
    Public Property Filter As String
    Public Property Order As String
    ''' <summary>
    ''' Limit is a String here, while Client_Subject_Data_In.Limit is an Integer? that can be left
    ''' as Nothing.
    ''' </summary>
    Public Property Limit As String
End Class

Public Class New_User_Data_In
    Public Property Name As String
    Public Property Surname As String
    Public Property Username As String
    Public Property Password As String
    Public Property Phone As String
    Public Property Email As String
    ''' <summary>
    ''' Language_ID is a String here but an Integer? in Update_User_Data, so moving a value between
    ''' the two needs a conversion.
    ''' </summary>
    Public Property Language_ID As String
End Class

''' <summary>
''' Unlike New_User_Data_In, this class carries no Password property.
''' </summary>
Public Class Update_User_Data
    Public Property Name As String
    Public Property Surname As String
    Public Property Username As String
    Public Property Phone As String
    Public Property Email As String
    Public Property Language_ID As Integer?
    Public Property Profile_Picture As String
End Class

Public Class Work_Order_Data_In
End Class

Public Class Ai_Chat_Data_In
End Class

Public Class Ai_Rules_Data_In
End Class

Public Class Country_City_Data_In
    Public Property Language As String
    Public Property Country_ID As Integer?
    ''' <summary>
    ''' Active_Only is a plain Boolean, so an instance built without setting it carries False.
    ''' </summary>
    Public Property Active_Only As Boolean
End Class

Public Class Coffee_Monitor_Data_In
    Public Property Database As String
    Public Property Sale_Items_Table As String
    ''' <summary>
    ''' Both limits are plain Integers and are 0 when not set.
    ''' </summary>
    Public Property Max_Orders As Integer
    Public Property Max_Items As Integer
End Class

Public Class Remote_Support_Device_In
End Class

Public Class Remote_Support_Request_In
End Class

Public Class Hadisen_Data_In
End Class

Public Class Client_Subject_Data_In
    Public Property Database As String
    ''' <summary>
    ''' Both IDs are Integer?, so an unset ID stays Nothing rather than 0.
    ''' </summary>
    Public Property Client_ID As Integer?
    Public Property Subject_ID As Integer?
    Public Property Active_Only As Boolean
    Public Property Limit As Integer?
End Class
