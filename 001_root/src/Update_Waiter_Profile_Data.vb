''' <summary>
''' Holds a waiter's profile fields for one company and connection, identified by GUID and IDs.
''' </summary>
Public Class Update_Waiter_Profile_Data
    Public Property Company_GUID As String
    Public Property Waiter_User_ID As Integer
    Public Property Waiter_Connection_ID As Integer
    Public Property Name As String
    Public Property Surname As String
    Public Property Phone As String
    Public Property Username As String
    ''' <summary>
    ''' Language_ID may be Nothing.
    ''' </summary>
    Public Property Language_ID As Integer?
End Class
