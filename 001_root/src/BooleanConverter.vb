Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class BooleanConverter
    Inherits JsonConverter(Of Boolean?)

    ''' <summary>
    ''' Accepts JSON booleans, and strings or integers equal to 1, 0 or blank after trimming; any
    ''' other string or integer, such as 2, falls out of the inner Select and throws below.
    ''' </summary>
    Public Overrides Function ReadJson(reader As JsonReader, objectType As System.Type, existingValue As Boolean?, hasExistingValue As Boolean, serializer As JsonSerializer) As Boolean?
        Dim token As JToken = JToken.Load(reader)

        Select Case token.Type

            Case JTokenType.String, JTokenType.Integer
                Select Case token.ToString.Trim
                    Case "1"
                        Return True
                    Case "0", ""
                        Return False
                End Select

            Case JTokenType.Boolean
                Return token.Value(Of Boolean)()

        End Select

        ' Null reads as False rather than Nothing.
        If token.Type = JTokenType.Null Then
            Return False
        Else
            Throw New JsonSerializationException(String.Format("Invalid value for Boolean?: {0}", token))
        End If
    End Function

    Public Overrides Sub WriteJson(writer As JsonWriter, value As Boolean?, serializer As JsonSerializer)
        If value IsNot Nothing Then
            ' Writes the string "1" or "0", not a JSON boolean, which ReadJson reads back through
            ' its string case.
            writer.WriteValue(If(value = True, "1", "0"))
        Else
            writer.WriteNull()
        End If
    End Sub
End Class
