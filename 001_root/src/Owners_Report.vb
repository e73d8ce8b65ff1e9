' Models an owner-facing dashboard report that Json.NET deserializes from JSON. It holds metadata,
' a summary of metrics, four titled sections of report tables, yesterday's turnover and four
' top-client lists. Table payloads stay as raw JSON tokens because their shape differs per report.
' GetSection lets callers pick a section by a name typed in English, Latin or Cyrillic.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class Owners_Report
    Public Property Success As Boolean
    Public Property Message As String
    Public Property User_ID As Integer?
    Public Property Company_ID As Integer?
    Public Property Database As String
    Public Property Role As String

    ''' <summary>
    ''' The summary, the sections and Yesterday have no initializer, so they are Nothing on a blank
    ''' report or when the JSON omits them. Only the lists start out empty.
    ''' </summary>
    Public Property Summary As Owner_Report_Summary
    Public Property Articles As Owner_Report_Section
    Public Property Clients As Owner_Report_Section
    Public Property Material As Owner_Report_Section
    Public Property Financial As Owner_Report_Section
    Public Property Yesterday As Owner_Report_Turnover
    Public Property Top_Debtors As New List(Of Owner_Report_Debtor)
    Public Property Top_Claimants As New List(Of Owner_Report_Debtor)
    Public Property Top_Buyers As New List(Of Owner_Report_Debtor)
    Public Property Top_Suppliers As New List(Of Owner_Report_Debtor)
    ''' <summary>
    ''' Keeps an untyped JSON object so that parts without a typed property are still reachable.
    ''' </summary>
    Public Property Raw_Reports As JObject

    Public Shared Function FromJson(Json As String) As Owners_Report
        If String.IsNullOrWhiteSpace(Json) Then
            Return New Owners_Report
        End If

        Return JsonConvert.DeserializeObject(Of Owners_Report)(Json)
    End Function

    Public Function GetSection(Name As String) As Owner_Report_Section
        If String.IsNullOrWhiteSpace(Name) Then
            Return Nothing
        End If

        ' Trimming and invariant lowercasing make the match ignore spacing and case, which also
        ' covers Cyrillic letters. For example, " Clients " becomes "clients" and returns Clients.
        ' Unknown names return Nothing, and so does a known section that was never filled.
        Select Case Name.Trim().ToLowerInvariant()
            Case "articles", "artikli", "артикли"
                Return Articles
            Case "clients", "klienti", "клиенти"
                Return Clients
            Case "material", "materijalno", "материјално"
                Return Material
            Case "financial", "finansisko", "финансиско"
                Return Financial
            Case Else
                Return Nothing
        End Select
    End Function
End Class

Public Class Owner_Report_Turnover
    Public Property Incoming As New Owner_Report_Row
    Public Property Supplier_Returns As New Owner_Report_Row
    Public Property Sales As New Owner_Report_Row
    Public Property Client_Returns As New Owner_Report_Row
    Public Property Cash_In As New Owner_Report_Row
    Public Property Cash_Out As New Owner_Report_Row
    Public Property Total As New Owner_Report_Row
End Class

Public Class Owner_Report_Row
    Public Property Count As Integer
    Public Property Amount As Decimal
End Class

Public Class Owner_Report_Debtor
    Public Property Client_ID As Integer
    Public Property Client_Name As String
    Public Property Amount As Decimal
    Public Property Sales As Decimal
    Public Property Client_Returns As Decimal
    Public Property Cash_In As Decimal
End Class

Public Class Owner_Report_Summary
    Public Property Title As String
    Public Property Items As New List(Of Owner_Report_Metric)
End Class

Public Class Owner_Report_Section
    Public Property Title As String
    Public Property Reports As New List(Of Owner_Report_Table)
End Class

Public Class Owner_Report_Table
    Public Property Key As String
    Public Property Title As String
    ''' <summary>
    ''' Left as a JToken so that each table can be an array, an object or a value without a fixed
    ''' schema.
    ''' </summary>
    Public Property Data As JToken
End Class
