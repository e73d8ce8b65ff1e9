''' <summary>
''' Holds one client of a company as filled from JSON by Newtonsoft and reaches the data source only
''' through Parent_Company.Parent_Connection. Display_Name shows either the company's short name or
''' the person's full name, depending on Is_Company. Get_Last_5 fetches one "last_5" record keyed by
''' client and article and returns its items in reverse order. States loads this client's cash
''' register entries and totals them before, within and after a date range. It then reloads the
''' company's articles and passes the same range to the incoming, returning and sale routines,
''' returning every result through ByRef parameters. Last_5_Result and Last_5_Item are the JSON
''' shapes used by that lookup.
''' </summary>
Public Class Client
    Public Property ID As Integer
    ''' <summary>
    ''' Set by the constructor, and set again by Clients.Read on each client it deserializes, so
    ''' that record lookups can reach the connection.
    ''' </summary>
    Public Parent_Company As Company

    Sub New(Company As Company)
        Parent_Company = Company
    End Sub

    Public Property XNet As Integer?
    Public Property Code As Integer?
    Public Property Short_Name As String
    Public Property Whole_Name As String
    Public Property Person_Name As String
    Public Property Person_Surname As String
    Public Property PID As String
    Public Property PID_Card_Number As String
    ''' <summary>
    ''' Read and written through BooleanJsonConverter instead of Newtonsoft's default boolean
    ''' handling, as is Archived below.
    ''' </summary>
    <Newtonsoft.Json.JsonConverter(GetType(BooleanJsonConverter))>
    Public Property Is_Company As Boolean
    Public Property Tax_Number As String
    Public Property Payment_Deadline As Integer?
    Public Property Address As String
    Public Property Number As String
    Public Property Postal_Code As String
    Public Property City As String
    Public Property Country As String
    Public Property Phone As String
    Public Property Phone1 As String
    Public Property Phone2 As String
    Public Property Contact As String
    Public Property Email As String
    Public Property WWW As String
    Public Property Status As String
    Public Property Group_ID As Integer?
    Public Property Language_ID As Integer?
    <Newtonsoft.Json.JsonConverter(GetType(BooleanJsonConverter))>
    Public Property Archived As Boolean?
    Public Property Gender As Integer?
    Public Property Hits As Integer?
    Public Property Virtual_State As Decimal?
    Public Property Systime As Date
    ''' <summary>
    ''' For a person, the two names are joined with a space, so Person_Name "Ana" with
    ''' Person_Surname Nothing gives "Ana " because &amp; treats Nothing as an empty string.
    ''' </summary>
    Public ReadOnly Property Display_Name As String
        Get
            If Is_Company Then
                Display_Name = Short_Name
            Else
                Display_Name = Person_Name & " " & Person_Surname
            End If
        End Get
    End Property

#Region "WinForms"
    ''' <summary>
    ''' These are typed as Object and nothing in this class reads or writes them.
    ''' </summary>
    Public Property Incoming As Object
    Public Property Outgoing As Object
    Public Property State As Object

#End Region

    Public Property Relations As RelationsX

    Function Get_Documents() As List(Of DocumentX)
    End Function

    Function Get_Last_5(Company As Company, ArticleID As Integer) As List(Of Last_5_Item)
        ' The filter key joins the client ID and article ID, so client 12 with article 7 queries
        ' id = '12-7'. Only the first deserialized match is kept, and FirstOrDefault gives Nothing
        ' when none matched.
        Dim Response As Last_5_Result = (Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of Last_5_Result))(Company.Parent_Connection.Get_Records("last_5", "id = '" & ID & "-" & ArticleID & "'"))).FirstOrDefault
        ' A missing record or missing content yields an empty list, so callers never receive
        ' Nothing.
        If Response Is Nothing OrElse Response.Content Is Nothing Then
            Get_Last_5 = New List(Of Last_5_Item)
        Else
            ' Ord numbers the items by their JSON position, starting at 0, so the descending sort
            ' reverses them: stored A, B, C return as C, B, A.
            Dim i As Integer = 0
            For Each x In Response.Content
                x.Ord = i
                i += 1
            Next
            Get_Last_5 = (From x In Response.Content Order By x.Ord Descending).ToList
        End If
    End Function

    Function Convert_To_Person(Name As String, Surname As String, Delete_Short_Name As Boolean, Delete_Whole_Name As Boolean) As Boolean
    End Function

    Function Convert_To_Company(Short_Name As String, Full_Name As String, Delete_Person_Name As Boolean, Delete_Person_Surname As Boolean) As Boolean
    End Function

    Sub States(From_Date As Date, To_Date As Date, ByRef Incoming_Before As Decimal, ByRef Returning_Before As Decimal, ByRef Cash_Out_Before As Decimal, ByRef Outgoing_Before As Decimal, ByRef Cash_In_Before As Decimal,
               ByRef Incoming As Decimal, ByRef Returning As Decimal, ByRef Cash_Out As Decimal, ByRef Outgoing As Decimal, ByRef Cash_In As Decimal,
               ByRef Incoming_After As Decimal, ByRef Returning_After As Decimal, ByRef Cash_Out_After As Decimal, ByRef Outgoing_After As Decimal, ByRef Cash_In_After As Decimal,
               ByRef Incomings As List(Of DocumentX), ByRef Incoming_Items As List(Of DocumentXItem), ByRef Returnings As DataTable, ByRef Returning_Items As DataTable,
               ByRef Outgoings As List(Of DocumentX), ByRef Outgoing_Items As List(Of DocumentXItem), ByRef Cash As List(Of Cash_Item))
        ' Replaces whatever list the caller passed with this client's cash register rows, selected
        ' by client_id.
        Cash = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of Cash_Item))(Parent_Company.Parent_Connection.Get_Records("cash_register", "client_id = " & ID))
        ' With no rows, the six cash totals keep the values the caller passed in rather than being
        ' reset to zero.
        If Cash.Count > 0 Then
            ' Before is Date < From_Date, within includes both ends, and after is Date > To_Date.
            ' Dates carry time, so a To_Date at midnight leaves out later entries that day. CDec
            ' keeps each amount's decimals.
            Cash_Out_Before = Cash.FindAll(Function(x) x.Date < From_Date).Sum(Function(x) CDec(x.Outgoing))
            Cash_Out = Cash.FindAll(Function(x) x.Date >= From_Date AndAlso x.Date <= To_Date AndAlso Not x.Outgoing Is DBNull.Value).Sum(Function(x) CDec(x.Outgoing))
            Cash_Out_After = Cash.FindAll(Function(x) x.Date > To_Date).Sum(Function(x) CDec(x.Outgoing))

            Cash_In_Before = Cash.FindAll(Function(x) x.Date < From_Date).Sum(Function(x) CDec(x.Incoming))
            Cash_In = Cash.FindAll(Function(x) x.Date >= From_Date AndAlso x.Date <= To_Date AndAlso Not x.Incoming Is DBNull.Value).Sum(Function(x) CDec(x.Incoming))
            Cash_In_After = Cash.FindAll(Function(x) x.Date > To_Date).Sum(Function(x) CDec(x.Incoming))
        End If
        ' The company's Articles is created on first use so that Reload never runs on Nothing.
        If Parent_Company.Articles Is Nothing Then
            Parent_Company.Articles = New Articles(Parent_Company)
        End If
        Parent_Company.Articles.Reload(False)
        ' Each call fills one Before, Between and After triple plus its document and item
        ' collections, using the articles reloaded just above.
        Incoming_States(From_Date, To_Date, Incoming_Before, Incoming, Incoming_After, Incomings, Incoming_Items)
        Returning_States(From_Date, To_Date, Returning_Before, Returning, Returning_After, Returnings, Returning_Items)
        Sale_States(From_Date, To_Date, Outgoing_Before, Outgoing, Outgoing_After, Outgoings, Outgoing_Items)
    End Sub

    Sub Incoming_States(From_Date As Date, To_Date As Date,
                        ByRef Before As Decimal, ByRef Between As Decimal, ByRef After As Decimal,
                        ByRef Incomings As List(Of DocumentX), ByRef Incoming_Items As List(Of DocumentXItem))
    End Sub

    Sub Sale_States(From_Date As Date, To_Date As Date,
                    ByRef Before As Decimal, ByRef Between As Decimal, ByRef After As Decimal,
                    ByRef Outgoings As List(Of DocumentX), ByRef Outgoing_Items As List(Of DocumentXItem))
    End Sub

    Sub Returning_States(From_Date As Date, To_Date As Date,
                         ByRef Before As Decimal, ByRef Between As Decimal, ByRef After As Decimal,
                         ByRef Returnings As DataTable, ByRef Returning_Items As DataTable)
    End Sub

End Class

Public Class Last_5_Result
    Public Property ID As String
    Public Property Content As List(Of Last_5_Item)
End Class

Public Class Last_5_Item
    ''' <summary>
    ''' Because it is Friend, Newtonsoft does not fill this from JSON by default; Get_Last_5 sets it
    ''' itself.
    ''' </summary>
    Friend Property Ord As Integer
    Public Property Number As Integer
    Public Property [Date] As Date
    Public Property Price As Decimal
End Class
