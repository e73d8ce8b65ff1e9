' Models a financial report that Json.NET builds from JSON. The top level carries a status, a
' message, a database and a date. It holds a cash section with incoming and outgoing rows and a
' balance, and a bank account section with domestic and foreign counts. FromJson returns a blank
' report for empty or whitespace input, and its nested sections are already constructed, so
' callers can read them without null checks.
Imports Newtonsoft.Json

Public Class Financial_Report
    Public Property Success As Boolean
    Public Property Message As String
    Public Property Database As String
    Public Property Report_Date As String
    Public Property Cash As New Financial_Cash_Report
    Public Property Bank_Accounts As New Financial_Bank_Accounts_Report

    Public Shared Function FromJson(Json As String) As Financial_Report
        If String.IsNullOrWhiteSpace(Json) Then
            Return New Financial_Report
        End If

        Return JsonConvert.DeserializeObject(Of Financial_Report)(Json)
    End Function
End Class

Public Class Financial_Cash_Report
    Public Property Incoming As New Financial_Report_Row
    Public Property Outgoing As New Financial_Report_Row
    Public Property Balance As Decimal
End Class

Public Class Financial_Report_Row
    Public Property Count As Integer
    Public Property Amount As Decimal
End Class

Public Class Financial_Bank_Accounts_Report
    Public Property Domestic_Count As Integer
    Public Property Foreign_Count As Integer

    Public ReadOnly Property Total_Count As Integer
        Get
            ' The total is computed on each read rather than stored, so 3 domestic plus 2 foreign
            ' gives 5. Being read-only, it is not set from JSON.
            Return Domestic_Count + Foreign_Count
        End Get
    End Property
End Class
