' Builds a Teacher, a subclass of User, from a User plus a TeacherInfo record. FromUser copies the
' User's serializable properties into a new Teacher through a JSON round trip, then overwrites the
' five teacher fields from TeacherInfo. TeacherInfo's JsonProperty names map lower-case keys such
' as user_id.
Imports Newtonsoft.Json


Public Class Teacher
    Inherits User

    Public Property Teacher_ID As Integer
    Public Property User_ID As Integer
    Public Property Teacher_Type As Nullable(Of Integer)
    Public Property Credits As Nullable(Of Integer)
    Public Property Status As String

    Public Shared Function FromUser(user As User, teacherInfo As TeacherInfo) As Teacher
        If user Is Nothing OrElse teacherInfo Is Nothing Then Return Nothing

        Dim settings As New JsonSerializerSettings()
        ' Marking every error handled makes Json.NET skip any member that fails to serialize
        ' instead of aborting, so that member stays at its default in the copied Teacher.
        settings.Error = Sub(sender, args)
                             args.ErrorContext.Handled = True
                         End Sub
        Dim jsonUser = JsonConvert.SerializeObject(user, settings)
        Dim _user As Teacher = JsonConvert.DeserializeObject(Of Teacher)(jsonUser)

        'Create final Teacher with INFO
        _user.Teacher_ID = teacherInfo.ID
        _user.User_ID = teacherInfo.User_ID
        _user.Teacher_Type = teacherInfo.Type
        _user.Credits = teacherInfo.Credits
        _user.Status = teacherInfo.Status

        Return _user
    End Function
End Class


Public Class TeacherInfo
    <JsonProperty("id")>
    Public Property ID As Integer

    <JsonProperty("user_id")>
    Public Property User_ID As Integer

    <JsonProperty("type")>
    Public Property Type As Nullable(Of Integer)

    <JsonProperty("credits")>
    Public Property Credits As Nullable(Of Integer)

    <JsonProperty("status")>
    Public Property Status As String
End Class
