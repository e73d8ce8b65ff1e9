Imports Newtonsoft.Json

Public Class Data_Out_Login

    ''' <summary>
    ''' The Success
    ''' </summary>
    Public Property Success As Boolean

    ''' <summary>
    ''' The Message
    ''' </summary>
    Public Property Message As String

    ''' <summary>
    ''' The User
    ''' </summary>
    Public Property User As User

    ''' <summary>
    ''' The Connections
    ''' </summary>
    Public Property Connection As List(Of User_Connection)

    ''' <summary>
    ''' The Tables
    ''' </summary>
    Public Property Tables As List(Of Table_Result)

    ''' <summary>
    ''' Bound to the JSON key teacher_info. The other properties use Newtonsoft's default name
    ''' matching, which ignores case.
    ''' </summary>
    <JsonProperty("teacher_info")>
    Public Property Teacher_Info As TeacherInfo
End Class

Public Class Table_Result
    Public Property Database_Name As String
    Public Property Table_Name As String
    Public Property Filter As String
    Public Property Order As String
    Public Property Limit As String
    ''' <summary>
    ''' Typed Object, so Newtonsoft stores a JToken or a primitive here for the caller to convert.
    ''' </summary>
    Public Property Data As Object
End Class

Public Class Tables_Data
    Private List As List(Of String)
End Class
