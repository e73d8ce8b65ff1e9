''' <summary>
''' Outcome of a demo usage check: whether it is allowed, a message, and today's bill counts.
''' </summary>
Public NotInheritable Class SyneNoDemoUsageDecision
    Public Property IsAllowed As Boolean
    Public Property Message As String
    Public Property BillsUsedToday As Integer
    Public Property BillsRemainingToday As Integer
End Class
