' Defines data shapes for reservation list rows and employee records, plus a loader for employees.
' Emploeyees.Get_By_User sends a ReadEmploeyees request through Get_Data and returns the result's
' Employees_Data, or a new empty list when Success is false. Emploeyee_Result adds two computed
' read-only properties on top of its stored fields.
Imports Newtonsoft.Json

Public Class Article_Reservation_List_Item
    Public Property Reservation_ID As Integer
    Public Property Reservation_Item_ID As Integer
    Public Property Reservation_Date As Date?
    Public Property Due_Date As Date?
    Public Property Client_ID As Integer
    Public Property Client_Name As String
    Public Property Article_ID As Integer
    Public Property Article_Name As String
    Public Property Operator_Warehouse_ID As Integer
    Public Property Source_Warehouse_ID As Integer
    Public Property Reserved_Warehouse_ID As Integer
    Public Property Quantity As Decimal
    Public Property Price_Out As Decimal
    Public Property Amount As Decimal
    Public Property Header_Note As String
    Public Property Item_Note As String
    Public Property Status As Integer
End Class
Public Class Emploeyees

    ''' <summary>
    ''' Callers get a new empty list rather than an error when the read does not succeed.
    ''' </summary>
    Public Function Get_By_User(User As User) As List(Of Emploeyee_Result)
        Dim Data_Out_Obj As Data_Out = Get_Data(New Data_In(User, Operation_Type.ReadEmploeyees), "")
        If Data_Out_Obj.Success Then
            Return Data_Out_Obj.Employees_Data
        Else
            Return New List(Of Emploeyee_Result)
        End If
    End Function

End Class

Public Class Emploeyee_Result

    Public Property ID As Integer
    Public Property User_ID As Integer
    Public Property Name As String
    Public Property Surname As String
    Public Property Username As String
    Public Property Passw As String
    Public Property PID As String
    Public Property Phone As String

    ''' <summary>
    ''' Json.NET reads and writes this property under the key language_id instead of the property
    ''' name.
    ''' </summary>
    <JsonProperty("language_id")>
    Public Property Language_ID As Integer?
    Public Property Company_ID As String
    Public Property Role As Integer?
    Public Property Gross_Sallary As Integer?
    Public Property Hourly_Sallary As Integer?
    Public Property Working_Hours As Integer?
    Public Property Position As String
    Public Property Start_Date As Date?
    Public Property Contract_Number As String
    Public Property Sifra_Tip_Raboten_Cas As String
    Public Property Sifra_Dvizenje As String
    Public Property Sifra_Podracno_Zdravstvo As String
    Public Property Sifra_Osloboduvanje As String
    Public Property Nadlezen_Organ_Edb As String
    ''' <summary>
    ''' This property and the untyped ones below have no As clause, so they are Object and keep
    ''' whatever type of value is assigned or deserialized.
    ''' </summary>
    Public Property Danocno_Oslob
    Public Property Municipality_Code As String
    Public ReadOnly Property Municipality_Code_Full As String
        Get
            ' VB string comparison treats Nothing as equal to an empty string, so an unset code
            ' also returns an empty string.
            If Municipality_Code <> "" Then
                ' The first entry in list order that starts with the code wins, and Find yields
                ' Nothing when no entry does.
                Return listComunities_MK.Find(Function(x) x.StartsWith(Municipality_Code))
            Else
                Return ""
            End If
        End Get
    End Property
    Public Property Bank_Account_Number As String
    Public Property Zadolzitelno_PIO
    Public Property Dopolnitelno_PIO
    Public Property Zadolzitelno_FZO
    Public Property Dopolnitelno_FZO
    Public Property Zadolzitelno_Povreda
    Public Property Dopolnitelno_Povreda
    Public Property Zadolzitelno_Vrabotuvanje
    Public Property Dopolnitelno_Vrabotuvanje
    Public Property Zadolzitelno_Beneficiran
    Public Property Dopolnitelno_Beneficiran
    Public Property Personalen_Danok
    Public Property Neto_Iznos
    Public Property Efektivno_Neto_Iznos
    Public Property Salary_Days As Integer?
    Public Property FromCSV As Boolean
    Public ReadOnly Property DisplayName As String
        Get
            ' A Nothing part concatenates as empty, so a missing surname leaves a trailing space.
            Return Name & " " & Surname
        End Get
    End Property

End Class
