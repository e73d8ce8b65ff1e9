''' <summary>
''' Holds the input for a feedback ticket, and Feedback_Filter_Data_In below holds the search
''' criteria; neither class has any logic beyond default values.
''' </summary>
Public Class Feedback_Ticket_Data_In
    ''' <summary>
    ''' Nullable, so Nothing when no ticket ID is set.
    ''' </summary>
    Public Property TicketId As Long?
    ''' <summary>
    ''' Has no initializer, so it stays Nothing until assigned; ActionSuggestions behaves the same
    ''' way.
    ''' </summary>
    Public Property MessageIds As List(Of Long)
    Public Property Title As String
    Public Property Description As String
    ''' <summary>
    ''' These defaults apply whenever the caller leaves Category or Priority unset.
    ''' </summary>
    Public Property Category As String = "feedback"
    Public Property Priority As String = "normal"
    Public Property SourceApp As String
    Public Property AppVersion As String
    Public Property ContextKey As String
    Public Property ContextTitle As String
    Public Property ContextRoute As String
    Public Property CompanyGuid As String
    Public Property CompanyDatabase As String
    Public Property CompanyName As String
    Public Property SenderUsername As String
    Public Property SenderDisplayName As String
    ''' <summary>
    ''' Typed Object, so the three snapshot properties accept a value of any shape.
    ''' </summary>
    Public Property SenderSnapshot As Object
    Public Property SystemSnapshot As Object
    Public Property FormSnapshot As Object
    Public Property ActionSuggestions As List(Of String)
End Class

Public Class Feedback_Filter_Data_In
    Public Property Status As String
    Public Property ContextKey As String
    Public Property CompanyGuid As String
    Public Property Search As String
    ''' <summary>
    ''' Starts at 100 when the caller supplies no Limit.
    ''' </summary>
    Public Property Limit As Integer = 100
End Class
