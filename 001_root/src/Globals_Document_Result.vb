' Holds a document result whose two TableInfo lists go through TableInfoListJsonConverter, so each
' accepts an array, one object, JSON inside a string, or null.
Imports Newtonsoft.Json

Public Class Document_Result
    Property Success As Boolean
    Property Database As String
    Property Base_Name As String
    Property Items_Name As String

    <JsonConverter(GetType(TableInfoListJsonConverter))>
    Property Base_Tables As List(Of TableInfo)

    <JsonConverter(GetType(TableInfoListJsonConverter))>
    Property Items_Tables As List(Of TableInfo)

End Class

Public Class TableInfo
    Property table_name As String
    Property data As Object
End Class
