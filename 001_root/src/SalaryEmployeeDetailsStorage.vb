Partial Public Class SalaryEmployeeDetailsStorage
    ''' <summary>
    ''' Employee_ID, or User_ID when it is 0, as the rows are keyed on load and save.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore>
    Public ReadOnly Property EmployeeKey As Integer
        Get
            Return If(Employee_ID <> 0, Employee_ID, User_ID)
        End Get
    End Property
End Class
