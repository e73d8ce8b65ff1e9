''' <summary>
''' Pairs two integer counts, one for tickets and one for Log_Main.
''' </summary>
Public Class Upload_Counts
    Public Property Tickets As Integer
    Public Property Log_Main As Integer
End Class
