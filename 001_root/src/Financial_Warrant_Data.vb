''' <summary>
''' Describes one financial warrant (a header) and its line items for a given database. The header
''' carries numbering and grouping inputs, a save mode and a request ID. Each item in Items is a
''' Financial_Warrant_Item_Data_In holding its own amounts and document details.
''' </summary>
Public Class Financial_Warrant_Data_In

    Public Property Database As String

    Public Property Prefix As String
    Public Property Year_Suffix As Boolean
    Public Property Group As String
    Public Property Sub_Group As String
    Public Property Warrant_Date As Date
    Public Property PC_Name As String
    Public Property Note As String
    ''' <summary>
    ''' Items is not created with New, so it stays Nothing until a caller assigns a list.
    ''' </summary>
    Public Property Items As List(Of Financial_Warrant_Item_Data_In)
    Public Property Save_Mode As String
    Public Property Request_ID As String

    Public Property Warrant_UID As Integer
    Public Property Warrant_Number As Integer
    Public Property Year As Integer

End Class

Public Class Financial_Warrant_Item_Data_In

    Public Property Item_ID As Integer
    Public Property Group As Integer
    Public Property Sub_Group As Integer
    ''' <summary>
    ''' Both sub-account fields are nullable, so an item may name no sub-account at all.
    ''' </summary>
    Public Property Sub_Account_Type As Integer?
    Public Property Sub_Account_ID As Integer?
    Public Property Account_X As String
    Public Property Document_Number As String
    Public Property Document_Description As String
    Public Property Document_Date As Date
    Public Property Warrant_Date As Date
    ''' <summary>
    ''' Each item carries separate Incoming and Outgoing decimal amounts rather than one signed
    ''' value.
    ''' </summary>
    Public Property Incoming As Decimal
    Public Property Outgoing As Decimal
    Public Property Note As String

End Class
