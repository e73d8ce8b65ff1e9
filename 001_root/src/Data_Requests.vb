''' <summary>
''' Declares the request payload classes, each a plain set of auto-properties with no logic apart
''' from Confirm_Code_Data_In. Bank statements, article transfers and coffee bills each carry a
''' nested list of item objects defined alongside them. Confirm_Code_Data_In alone converts itself
''' to and from a flat JSON text through its ToJson property. The getter writes ID and Code, and the
''' setter reads them back by splitting the text on commas and colons.
''' </summary>
Public Class Bank_Statement_Data_In
    Public Property Database As String
    Public Property Prefix As String
    Public Property Account_Number As String
    Public Property Number As Integer
    Public Property Statement_Date As Date
    Public Property Start_State As Decimal
    Public Property Final_State As Decimal
    ''' <summary>
    ''' Not initialized, so Items is Nothing until a caller assigns a list.
    ''' </summary>
    Public Property Items As List(Of Bank_Statement_Item_Data_In)
End Class
Public Class Bank_Statement_Item_Data_In
    Public Property Account_Number As String
    Public Property Statement_ID As Integer
    Public Property From_Account_Number As String
    Public Property Client_Name As String
    Public Property Number As Integer
    Public Property Incoming As Decimal
    Public Property Outgoing As Decimal
    Public Property Code As Integer
    Public Property Description As String
End Class
Public Class Census_Data_In
    Public Property Database As String
End Class
Public Class Census_Item_Data_In
    Public Property I As Integer
    Public Property Q As Decimal
    Public Property pi As Decimal
    Public Property po As Decimal
    Public Property ti As Decimal
    ''' <summary>
    ''' Brackets escape To, a reserved word in Visual Basic, so it can serve as a property name.
    ''' </summary>
    Public Property [to] As Decimal
End Class
Public Class Accountant_Client_States
    Public Property Database As String
    Public Property Prefix As String
End Class
Public Class Warehouse_Articles_Data_In
    Public Property Database As String
    Public Property Single_Article_ID As Integer
End Class
Public Class Transfer_Articles_Data_In
    Public Property Database As String
    Public Property From As Integer
    ''' <summary>
    ''' Bracketed for the same reason, since To is a keyword.
    ''' </summary>
    Public Property [To] As Integer
    ''' <summary>
    ''' Left uninitialized, unlike the coffee bill's Items, so it starts as Nothing.
    ''' </summary>
    Public Property List As List(Of Transfer_Article_Unit)
End Class
Public Class Transfer_Article_Unit
    Public Property ID As Integer
    Public Property Q As Decimal
End Class
Public Class Get_UID_Data_In
    Public Property Count As Integer
End Class
Public Class New_Company_Data_In
    Public Property Short_Name As String
    Public Property Whole_Name As String
    Public Property Database As String
    Public Property Guid As String
    Public Property Connection_Type As Integer?
    Public Property Connection_Mode As String
    Public Property Offline As Boolean
    Public Property Server_Address As String
    Public Property Local_IP As String
    Public Property Address As String
    Public Property Number As String
    Public Property City As String
    Public Property City_ID As Integer?
    Public Property Country As String
    Public Property Country_ID As Integer?
    Public Property Tax_Number As String
    Public Property PID As String
    Public Property Tax_Obligated As Boolean

End Class
Public Class Coffee_Bill_Data_In
    Public Property Database As String
    Public Property Table_Name As String
    Public Property Waiter_ID As Integer
    Public Property Table_Number As Integer
    Public Property Client_ID As Integer
    Public Property Bill_Date As Date
    Public Property Note As String
    Public Property PC_Name As String
    Public Property Fiscal As Boolean
    Public Property Rashod As Boolean
    Public Property Rashod_Note As String
    Public Property Gratis As Boolean
    Public Property Gratis_Note As String
    ''' <summary>
    ''' The initializer creates an empty list for each new instance, so Items starts empty and not
    ''' Nothing.
    ''' </summary>
    Public Property Items As New List(Of Coffee_Bill_Item_Data_In)
End Class
Public Class Coffee_Bill_Item_Data_In
    Public Property Article_ID As Integer
    Public Property Article_Group_ID As Integer
    Public Property Quantity As Decimal
    Public Property Price_In As Decimal
    Public Property Price_Out_Base As Decimal
    Public Property Price_Out As Decimal
    Public Property Tax_Out As Integer
    Public Property Note As String
End Class
Public Class Confirm_Code_Data_In
    Public Property ID As Integer
    Public Property Code As String
    Public Property ToJson As String
        Get
            ' Doubled braces produce literal braces in the interpolated string, and Code is
            ' inserted as is; ID 5 with Code ab yields {"ID":5,"Code":"ab"}.
            Return $"{{""ID"":{ID},""Code"":""{Code}""}}"
        End Get
        Set(value As String)
            Dim str As String = value
            ' Outer braces are stripped and the rest split on commas, so {"ID":5,"Code":"ab"}
            ' gives the parts "ID":5 and "Code":"ab".
            Dim parts As String() = str.Trim("{"c, "}"c).Split(","c)

            For Each part In parts
                ' Only the first two pieces are read, so a value that contains a colon keeps just
                ' its text before that colon.
                Dim kv As String() = part.Split(":"c)
                Dim key As String = kv(0).Trim(""""c)
                Dim val As String = kv(1).Trim(""""c)

                ' Keys other than ID and Code are ignored, and Integer.Parse throws if the ID text
                ' is not a whole number.
                If key = "ID" Then
                    ID = Integer.Parse(val)
                ElseIf key = "Code" Then
                    Code = val
                End If
            Next
        End Set
    End Property
End Class
