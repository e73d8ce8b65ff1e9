''' <summary>
''' Holds one school's data as a plain property bag, where City_ID and Country_ID can be Nothing
''' when no ID is set, and Tax_Obligated starts False.
''' </summary>
Public Class Almanac_School_Data_In
    Public Property Short_Name As String
    Public Property Whole_Name As String
    Public Property Address As String
    Public Property Number As String
    Public Property City As String
    Public Property City_ID As Integer?
    Public Property Country As String
    Public Property Country_ID As Integer?
    Public Property Tax_Number As String
    Public Property PID As String
    Public Property Tax_Obligated As Boolean
End Class
