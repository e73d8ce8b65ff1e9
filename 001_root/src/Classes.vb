Imports Newtonsoft.Json

''' <summary>
''' Reads booleans, integers and strings, and always writes the strings "1" and "0".
''' </summary>
Public Class BooleanJsonConverter
    Inherits JsonConverter

    Public Overrides Function CanConvert(objectType As Type) As Boolean
        Return objectType Is GetType(Boolean) OrElse objectType Is GetType(Boolean?)
    End Function

    Public Overrides Function ReadJson(reader As JsonReader, objectType As Type, existingValue As Object, serializer As JsonSerializer) As Object
        ' Добра пракса: Ако е празно (null), врати false (или според твоята бизнис логика)
        If reader.TokenType = JsonToken.Null Then Return False

        ' A JSON null has already returned False, so a Boolean? target never receives Nothing from
        ' this converter.
        Select Case reader.TokenType
            Case JsonToken.Boolean
                Return Convert.ToBoolean(reader.Value)
            ' Only 1 is True; 2 or -1 read as False. A number outside Int32 range makes CInt
            ' throw.
            Case JsonToken.Integer
                ' Вариант 2: Глобално поправка, ако броиш само 1, тогава е TRUE
                ' Ако броиш 0 и 1, кажи на системата да върне False като го видиш 0
                Return CInt(reader.Value) = 1
            Case JsonToken.String
                Dim strVal = reader.Value.ToString().Trim().ToLower()
                If strVal = "1" OrElse strVal = "true" OrElse strVal = "yes" Then Return True
                If strVal = "0" OrElse strVal = "false" OrElse strVal = "no" Then Return False
                ' Any other text, including an empty string, reads as False without an error.
                Return False
            Case Else
                ' Floats, dates, arrays and objects end up here and fail deserialization.
                Throw New JsonSerializationException($"Unexpected token {reader.TokenType} at path {reader.Path}, value: {reader.Value}")
        End Select

    End Function

    Public Overrides Sub WriteJson(writer As JsonWriter, value As Object, serializer As JsonSerializer)
        If value IsNot Nothing And TypeOf value Is Boolean Then
            ' Writing strings rather than JSON booleans still round-trips, because the String
            ' branch above reads them back.
            writer.WriteValue(If(CBool(value), "1", "0"))
        Else
            writer.WriteNull()
        End If
    End Sub
End Class

Public Class TimeSpanConverter
    Inherits JsonConverter

    ' Указва, че този конвертор ще обработва само TimeSpan типове
    Public Overrides Function CanConvert(objectType As Type) As Boolean
        Return (objectType Is GetType(TimeSpan) OrElse objectType Is GetType(TimeSpan?))
    End Function

    ' Четене от JSON -> Към .NET TimeSpan
    Public Overrides Function ReadJson(reader As JsonReader, objectType As Type, existingValue As Object, serializer As JsonSerializer) As Object
        Dim value = reader.Value?.ToString()
        If String.IsNullOrWhiteSpace(value) Then
            ' Empty or whitespace text gives Nothing for TimeSpan? and TimeSpan.Zero for TimeSpan.
            Return If(objectType = GetType(TimeSpan?), CObj(Nothing), TimeSpan.Zero)
        End If
        ' "01:30:00" gives 1 h 30 min, and "1.02:00:00" gives 1 day 2 h. Any other format throws
        ' FormatException.
        Return TimeSpan.Parse(value, System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ' Писане от .NET TimeSpan -> Към JSON
    Public Overrides Sub WriteJson(writer As JsonWriter, value As Object, serializer As JsonSerializer)
        If value Is Nothing Then
            ' An empty string here reads back through the whitespace check as Nothing or Zero.
            writer.WriteValue("")
        Else
            writer.WriteValue(value.ToString())
        End If
    End Sub
End Class
