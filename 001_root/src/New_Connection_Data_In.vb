''' <summary>
''' Gathers what is needed to register a new company connection: database name, company names,
''' address, tax identifiers, tax status and account-plan choices.
''' </summary>
Public Class New_Connection_Data_In

    Public Property Database_Name As String
    Public Property Short_Name As String
    Public Property Whole_Name As String
    Public Property Address As String
    Public Property Number As String
    Public Property City As String
    Public Property Tax_Number As String
    Public Property PID As String
    Public Property Tax_Obligated As Boolean
    ''' <summary>
    ''' Plan_Type and Accountant_Plan are both Account_Plan_Type values but are kept as separate
    ''' properties.
    ''' </summary>
    Public Property Plan_Type As Account_Plan_Type
    Public Property Konten_Plan_Source As Konten_Plan_Source
    Public Property Source_Type As Integer
    Public Property Accountant_Plan As Account_Plan_Type

End Class
