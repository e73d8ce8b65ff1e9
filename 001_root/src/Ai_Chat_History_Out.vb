''' <summary>
''' Holds a chat session record and a chat message record as plain properties. Besides Id and
''' Created_At, the only field they share is the Session_Guid string.
''' </summary>
Public Class Ai_Chat_Session_Result
    Property Id As Integer
    Property Session_Guid As String
    Property User_Id As Integer
    Property Title As String
    Property Context As String
    Property Module_Name As String
    Property Company_ID As String
    ''' <summary>
    ''' Nullable, so a session may have no company row number, while Company_ID is a separate
    ''' string.
    ''' </summary>
    Property Company_Row_ID As Integer?
    Property Created_At As Date?
    Property Updated_At As Date?
End Class

Public Class Ai_Chat_Message_Result
    Property Id As Integer
    Property Session_Guid As String
    Property Role As String
    Property Text As String
    Property Sequence_No As Integer
    Property Created_At As Date?
End Class
