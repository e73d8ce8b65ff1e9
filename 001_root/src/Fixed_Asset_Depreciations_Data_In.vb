''' <summary>
''' Selects depreciation input for one fixed asset within an optional date range.
''' </summary>
Public Class Fixed_Asset_Depreciations_Data_In

    Public Property Database As String
    Public Property Prefix As String
    Public Property Fixed_Asset_ID As Integer
    ''' <summary>
    ''' Sub_Account_Type is 10 unless the caller sets it.
    ''' </summary>
    Public Property Sub_Account_Type As Integer = 10
    ''' <summary>
    ''' Either date bound can be left as Nothing.
    ''' </summary>
    Public Property From_Date As Date?
    Public Property To_Date As Date?

End Class
