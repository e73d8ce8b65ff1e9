''' <summary>
''' Holds the result of a quick report: the raw Quick_Report items, one overview of totals and
''' counts, and grouped summaries by user, type, day, tax type and service type, plus daily entries.
''' Each list property starts as an empty list and Overview starts as a new instance, so readers can
''' iterate or read totals without null checks unless a property is replaced.
''' </summary>
Public Class Quick_Report_Dashboard

    Public Property Items As New List(Of Quick_Report)

    Public Property Overview As New Quick_Report_Overview

    Public Property By_User As New List(Of Quick_Report_Group_Summary)
    Public Property By_Type As New List(Of Quick_Report_Group_Summary)
    Public Property By_Day As New List(Of Quick_Report_Group_Summary)
    Public Property By_Tax_Type As New List(Of Quick_Report_Group_Summary)
    Public Property By_Service_Type As New List(Of Quick_Report_Group_Summary)
    ''' <summary>
    ''' Unlike the other groupings, daily entries use Quick_Dayly_Report rather than
    ''' Quick_Report_Group_Summary.
    ''' </summary>
    Public Property Daily As New List(Of Quick_Dayly_Report)


End Class

Public Class Quick_Report_Overview
    Public Property Total_Items As Integer
    Public Property Total_Amount As Decimal
    Public Property Total_Tax As Decimal

    Public Property Ticket_Sold_Count As Integer
    Public Property Ticket_Sold_Amount As Decimal

    Public Property Markica_Sold_Count As Integer
    Public Property Markica_Sold_Amount As Decimal

    Public Property Deleted_Count As Integer

    Public Property Distinct_User_Count As Integer
    Public Property Distinct_Day_Count As Integer
End Class

Public Class Quick_Report_Group_Summary
    ''' <summary>
    ''' Nullable, so a group can have no integer key while Label and SecondaryLabel still name it.
    ''' </summary>
    Public Property Key As Integer?
    Public Property Label As String
    Public Property SecondaryLabel As String
    Public Property Count As Integer
    Public Property Amount As Decimal
    Public Property Tax As Decimal
    Public Property Percentage As Decimal
End Class
