''' <summary>
''' Carries the account credentials and company identifier together with the waiter's user and
''' connection IDs and the new password to assign.
''' </summary>
Public Class Change_Waiter_Password_Data
    Public Property Username As String
    Public Property Password As String
    Public Property Company_GUID As String
    Public Property Waiter_User_ID As Integer
    Public Property Waiter_Connection_ID As Integer
    Public Property New_Waiter_Password As String
End Class
