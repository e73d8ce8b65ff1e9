' Reads JSON into a List(Of TableInfo), whatever shape it arrives in: null, a string containing
' JSON, an array or a single object. Every path returns a list and never Nothing. Writing hands
' the value to the serializer unchanged.
Imports System
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class TableInfoListJsonConverter
    Inherits JsonConverter

    Public Overrides Function CanConvert(objectType As Type) As Boolean
        ' The type must match exactly, so other collection types or subclasses are not claimed.
        Return objectType Is GetType(List(Of TableInfo))
    End Function

    Public Overrides Function ReadJson(reader As JsonReader, objectType As Type, existingValue As Object, serializer As JsonSerializer) As Object
        ' A JSON null gives an empty list instead of Nothing.
        If reader.TokenType = JsonToken.Null Then Return New List(Of TableInfo)

        ' JToken.Load loeb JSON-väärtuse mällu objektimudeliks edaseks lugemiseks
        Dim tok = JToken.Load(reader)

        ' Kui data, mis on tegelikult list, on stringi sisse pakitud, siis:
        If tok.Type = JTokenType.String Then
            Dim s As String = tok.Value(Of String)()
            If String.IsNullOrWhiteSpace(s) Then Return New List(Of TableInfo)
            ' The string's content is parsed again, so a string holding an array text becomes an
            ' array token for the checks below.
            tok = JToken.Parse(s)
        End If

        If tok.Type = JTokenType.Array Then
            Return tok.ToObject(Of List(Of TableInfo))(serializer)
        End If

        If tok.Type = JTokenType.Object Then
            ' A lone object is wrapped into a one-element list.
            Return New List(Of TableInfo) From {tok.ToObject(Of TableInfo)(serializer)}
        End If

        ' Any other token, such as a number, a boolean or a string that parsed to another string,
        ' gives an empty list.
        Return New List(Of TableInfo)
    End Function

    Public Overrides Sub WriteJson(writer As JsonWriter, value As Object, serializer As JsonSerializer)
        serializer.Serialize(writer, value)
    End Sub
End Class
