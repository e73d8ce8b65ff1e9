' Plain data classes carry request payloads for reports, generic table inserts, updates and
' deletes, document queries, company updates and waiter accounts, and are shaped for JSON
' deserialization. Update_Data adds IsValid, which checks a payload before it is used. Insert_Pair
' supplies the column/value pairs for both insert and update requests. Document_Data_In routes its
' two dates through DateOnlyJsonConverter so they travel as yyyy-MM-dd text. Nullable integer
' properties let an absent value be told apart from zero.
Imports System.Xml.Serialization
Imports Newtonsoft.Json

Public Class Owner_Report_Data_In
    Public Property Database As String
    Public Property Company_ID As String
    Public Property Company_Row_ID As Integer?

    Public Property Warehouse_ID As Integer?
    Public Property Report_Date As String
End Class

Public Class Financial_Report_Data_In
    Public Property Database As String
    Public Property Company_ID As String
    Public Property Company_Row_ID As Integer?

    Public Property Warehouse_ID As Integer?
    Public Property Report_Date As String
End Class

Public Class Profit_Report_Data_In
    Public Property Database As String
    Public Property Company_ID As String
    Public Property Company_Row_ID As Integer?

    Public Property From_Date As String
    Public Property To_Date As String
End Class


Public Class Insert_Data
    Public Property Database As String
    Public Property Table As String
    Public Property List As List(Of Insert_Pair)
End Class

Public Class Update_Data
    Public Property Database As String
    Public Property Tables As List(Of String)
    Public Property ID As Integer?
    Public Property UID As Integer?

    Public Property Columns As List(Of Insert_Pair)


    ''' <summary>
    ''' Returns False on the first broken rule and True only when all pass; for example ID = 5 with
    ''' Tables {"A","B"} fails the last check, while UID = 5 with the same two tables passes because
    ''' the single-table limit applies only to ID.
    ''' </summary>
    Public Function IsValid() As Boolean
        ' 1. Database is required
        If String.IsNullOrEmpty(Database) Then
            Return False
        End If

        ' 2. At least one table required
        If Tables Is Nothing OrElse Tables.Count = 0 Then
            Return False
        End If

        ' 3. At least one column to update
        If Columns Is Nothing OrElse Columns.Count = 0 Then
            Return False
        End If

        ' 4. Exactly one identifier source must be selected
        If Not ID.HasValue And Not UID.HasValue Then
            Return False
        End If
        If ID.HasValue And UID.HasValue Then
            Return False
        End If

        ' 5. If ID is used (row_id) update one table only
        If ID.HasValue And Tables.Count > 1 Then
            Return False
        End If

        Return True
    End Function
End Class
Public Class Delete_Data
    Public Property Database As String
    Public Property Tables As List(Of String)
    Public Property ID As Integer?
    Public Property UID As Integer?
End Class

Public Class Insert_Pair
    Public Property [Column] As String
    Public Property Value As String
    ''' <summary>
    ''' The empty constructor lets a deserializer create the pair and then set Column and Value; the
    ''' two-argument one builds pairs in code.
    ''' </summary>
    Sub New()

    End Sub
    Sub New([Column] As String, Value As String)
        Me.Column = [Column]
        Me.Value = Value
    End Sub
End Class

Public Class Document_Data_In
    Public Property Database As String
    Public Property Base_Name As String
    Public Property Items_Name As String
    ''' <summary>
    ''' These integers are not nullable, so a value missing from the JSON arrives as 0 rather than
    ''' Nothing.
    ''' </summary>
    Public Property Warehouse_ID As Integer
    Public Property Internal_ID As Integer
    Public Property Client_ID As Integer
    Public Property User_ID As Integer
    ''' <summary>
    ''' The converter makes this date read and write as yyyy-MM-dd text instead of a full timestamp.
    ''' </summary>
    <JsonConverter(GetType(DateOnlyJsonConverter))>
    Public Property From_Date As Date
    <JsonConverter(GetType(DateOnlyJsonConverter))>
    Public Property To_Date As Date
    Public Property Date_Column As String
    Public Property Year_Sufix As Boolean
    Public Property Filter As String

End Class
Public Class DateOnlyJsonConverter
    Inherits JsonConverter

    ''' <summary>
    ''' Accepting nullable DateTime as well lets the same converter serve optional date properties.
    ''' </summary>
    Public Overrides Function CanConvert(ByVal objectType As Type) As Boolean
        Return objectType Is GetType(DateTime) OrElse objectType Is GetType(DateTime?)
    End Function

    Public Overrides Sub WriteJson(writer As JsonWriter, value As Object, serializer As JsonSerializer)
        If value Is Nothing Then
            writer.WriteNull()
        Else
            ' The invariant culture keeps digits and separators fixed whatever the server locale;
            ' any time of day is dropped on output.
            writer.WriteValue(DirectCast(value, DateTime).ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture))
        End If
    End Sub

    Public Overrides Function ReadJson(reader As JsonReader, objectType As Type, existingValue As Object, serializer As JsonSerializer) As Object
        If reader.TokenType = JsonToken.Null Then Return Nothing

        ' The reader may already have turned a date-like string into a Date, depending on its date
        ' parsing setting; that value is returned as is, time included.
        If TypeOf reader.Value Is Date Then Return DirectCast(reader.Value, Date)
        Dim text As String = If(reader.Value?.ToString(), String.Empty)

        Dim parsed As Date
        ' The exact yyyy-MM-dd form is tried first, then a looser invariant-culture parse that
        ' also accepts forms with a time.
        If Date.TryParseExact(text, "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, parsed) Then
            Return parsed
        End If

        If Date.TryParse(text, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, parsed) Then
            Return parsed
        End If

        ' Text that neither parse accepts becomes Date.MinValue instead of raising an error.
        Return Date.MinValue
    End Function
End Class

Public Class Update_Company_Data
    Public Property Company_GUID As String
    Public Property Company_Row_ID As Integer?
    Public Property Short_Name As String
    Public Property Whole_Name As String
    Public Property Phone As String
    Public Property Email As String
    Public Property Address As String
    Public Property Number As String
    Public Property City As String
    Public Property PID As String
    Public Property Tax_Number As String

    Public Property Logo As String

End Class


#Region "Waiter"

''' <summary>
''' Two separate credential pairs are carried: Username/Password and
''' Waiter_Username/Waiter_Password.
''' </summary>
Public Class New_Waiter_Data
    Public Property Username As String
    Public Property Password As String
    Public Property Company_GUID As String
    Public Property Waiter_Name As String
    Public Property Waiter_Surname As String
    Public Property Waiter_Phone As String

    Public Property Waiter_Username As String

    Public Property Waiter_Password As String
End Class
Public Class Delete_Waiter_Connection_Data
    Public Property Username As String
    Public Property Password As String
    Public Property Company_GUID As String
    ''' <summary>
    ''' Both identifiers are non-nullable, so a missing value deserializes as 0.
    ''' </summary>
    Public Property Waiter_User_ID As Integer
    Public Property Waiter_Connection_ID As Integer
End Class

#End Region
