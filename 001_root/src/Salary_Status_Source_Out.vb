' Pairs a database name with its list of salary status settings, serialized under lowercase keys.
Imports Newtonsoft.Json

Public Class Salary_Status_Source_Out
    <JsonProperty("database")>
    Public Property Database As String
    <JsonProperty("settings")>
    Public Property Settings As List(Of Salary_Status_Setting_Out)
End Class
