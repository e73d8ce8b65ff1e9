''' <summary>
''' Holds a success flag, a message and a list of client states.
''' </summary>
Public Class Accountant_Client_States_Out
    Property Success As Boolean
    Property Message As String
    Property States As List(Of Accountant_Client_State)
End Class
