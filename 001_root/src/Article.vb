' Holds one stock article: its catalogue data, its flags and its per-period stock movement
' figures, tied to the Company passed to the constructor. InserNew turns selected fields into
' column/value pairs and sends them through Get_Data to the connection's server. It resends while
' the company's Solved_Exception accepts the error, then stores the returned ID. UpdateBarcode and
' AddVariation then act on that ID through the company. Boolean flags are read and written as JSON
' through BooleanJsonConverter.
Imports System.Globalization
Imports Newtonsoft.Json

Public Class Article

    ''' <summary>
    ''' Company whose Prefix, Update_Tables, Articles list and RunQuery the instance methods use.
    ''' InserNew takes its own Company argument, which hides this field inside that method.
    ''' </summary>
    Public XX As Company

    Private _Variations As Variations
    Private pref As String = ""


    Public Sub New(ByVal Company As Company)
        XX = Company
    End Sub

#Region "Properties"

    Property Variations As Variations
        Get
            Return _Variations
        End Get
        Set
            _Variations = Value
        End Set
    End Property

    Property ID As Int32
    Property Code As Int32?
    Property Barcode As String
    Property Supplier_Code As String
    Property Name As String
    Property Unit As String
    Property Price_In As Decimal?
    Property Price_Out As Decimal?

    Property On_Stock As Decimal?
    Property On_Stock_Gray As Decimal?
    <JsonConverter(GetType(BooleanJsonConverter))>
    Property Exclude_From_Census As Boolean?


    ReadOnly Property On_Stock_Display As String
        Get
            ' The Is_Service getter never returns Nothing, so a service always shows a blank
            ' stock.
            If Is_Service.GetValueOrDefault(False) = True Then Return String.Empty
            If On_Stock Is Nothing OrElse On_Stock = 0 Then Return String.Empty

            ' Null or zero stock gives a blank. Otherwise the value is shown with two decimals in
            ' the current culture, e.g. 1234.5 shows as "1,234.50" under en-US.
            Return On_Stock.Value.ToString("N2", CultureInfo.CurrentCulture)
        End Get
    End Property

    Property Tax_In As Decimal?
    Property Tax_Out As Decimal?
    Property Peaces_In_Packet As Decimal?
    Property DW As Decimal?
    Property DX As Decimal?
    Property DY As Decimal?
    Property DZ As Decimal?
    Property Status As String
    Property Category_ID As Int32?
    Property Category_Dsp As String

    Property Group_ID As Int32?
    Property Group_Name As String

    ''' <summary>
    ''' The first three backing fields are plain Boolean, so their nullable properties never return
    ''' Nothing. Is_Kitchen0 is nullable and keeps a true three-state value.
    ''' </summary>
    Private Is_Home_Made0 As Boolean
    Private Is_Service0 As Boolean
    Private Is_Repro0 As Boolean
    Private Is_Kitchen0 As Boolean?

    <JsonConverter(GetType(BooleanJsonConverter))>
    Property Is_Home_Made As Boolean?
        Get
            Return Is_Home_Made0
        End Get
        Set
            ' GetValueOrDefault stores Nothing as False, so after a Nothing assignment the getter
            ' returns False.
            Is_Home_Made0 = Value.GetValueOrDefault()
        End Set
    End Property

    <JsonConverter(GetType(BooleanJsonConverter))>
    Property Is_Service As Boolean?
        Get
            Return Is_Service0
        End Get
        Set
            Is_Service0 = Value.GetValueOrDefault()
        End Set
    End Property

    <JsonConverter(GetType(BooleanJsonConverter))>
    Property Is_Repro As Boolean?
        Get
            Return Is_Repro0
        End Get
        Set
            Is_Repro0 = Value.GetValueOrDefault()
        End Set
    End Property

    <JsonConverter(GetType(BooleanJsonConverter))>
    Property Is_Kitchen As Boolean?
        Get
            Return Is_Kitchen0
        End Get
        Set
            ' No defaulting here, so Is_Kitchen can still read back as Nothing.
            Is_Kitchen0 = Value
        End Set
    End Property

    ''' <summary>
    ''' This public property backs Is_Decimal_Quantity. Because it is public, Newtonsoft also
    ''' serializes it under its own name, without the converter.
    ''' </summary>
    Public Property Is_Decimal_Quantity0 As Boolean

    <JsonConverter(GetType(BooleanJsonConverter))>
    Public Property Is_Decimal_Quantity As Boolean
        Get
            Return Is_Decimal_Quantity0
        End Get
        Set
            Is_Decimal_Quantity0 = Value
        End Set
    End Property

    Public Property Is_Public0 As Boolean

    <JsonConverter(GetType(BooleanJsonConverter))>
    Public Property Is_Public As Boolean
        Get
            Return Is_Public0
        End Get
        Set
            Is_Public0 = Value
        End Set
    End Property

    Property Last_Edit As Date?
    <JsonConverter(GetType(BooleanJsonConverter))>
    Property Archived As Boolean?
    Property Archived_Time As Date?
    Property Min_Quantity As Decimal?
    Property Max_Quantity As Decimal?
    Property Tarif As String
    Property Rate As Decimal?
    Property Out_Hits As Int32?
    Property In_Hits As Int32?
    Property Supplier_ID As Int32?
    Property Producer_Company As String
    Property Producer_Address As String
    Property Producer_Country As String
    Property Importer As String
    Property Importer_Address As String
    Property Composition As String

    ''' <summary>
    ''' Each movement figure below comes as a plain and a _Gray pair. This class only stores them,
    ''' and Total has no _Gray partner.
    ''' </summary>
    Property Census As Decimal?
    Property Census_Gray As Decimal?

    Property Countered As Decimal?
    Property Countered_Gray As Decimal?

    Property Corrected As Decimal?
    Property Corrected_Gray As Decimal?

    Property Previous As Decimal?
    Property Previous_Gray As Decimal?

    Property Received As Decimal?
    Property Received_Gray As Decimal?

    Property Sold As Decimal?
    Property Sold_Gray As Decimal?

    Property Produced As Decimal?
    Property Produced_Gray As Decimal?

    Property Spent As Decimal?
    Property Spent_Gray As Decimal?

    Property Internal As Decimal?
    Property Internal_Gray As Decimal?

    Property Imported As Decimal?
    Property Imported_Gray As Decimal?

    Property Exported As Decimal?
    Property Exported_Gray As Decimal?

    Property Manipulated As Decimal?
    Property Manipulated_Gray As Decimal?

    Property Total As Decimal?

    Property Last_Sold As String
    Property Last_Sole_Date As Date?

    Property Last_Received As String
    Property Last_Received_Date As Date?

    <JsonConverter(GetType(BooleanJsonConverter))>
    Property Lot_Enabled As Boolean?

#End Region

    Public ReadOnly Property Supplier_Code_Ignored() As String
        Get
            ' Strips dashes, dots and spaces for matching, e.g. "AB-12. 3" becomes "AB123". A
            ' Nothing code gives "".
            If Supplier_Code IsNot Nothing Then Return Supplier_Code.Replace("-", "").Replace(".", "").Replace(" ", "")

            Return ""
        End Get
    End Property

    Public Result_From As String
    Public Result_From_Gray As String

    Public Function InserNew(ByVal XX As Company) As Int32
        ' The table name is the company prefix plus "articles", e.g. prefix "shop1_" gives
        ' "shop1_articles".
        Dim Table As String = String.Format("{0}articles", XX.Prefix)
        Dim List As New List(Of Insert_Pair)

        ' The code is sent only when it has a value. Invariant culture keeps the digits free of
        ' culture-specific formatting.
        If Code IsNot Nothing Then List.Add(New Insert_Pair("code", Code.Value.ToString(CultureInfo.InvariantCulture)))
        List.Add(New Insert_Pair("supplier_code", Supplier_Code))
        List.Add(New Insert_Pair("name", Name))
        ' In VB a Nothing string equals "", so both a missing and an empty barcode leave the
        ' column out of the insert.
        If Barcode <> "" Then List.Add(New Insert_Pair("barcode", Barcode))
        List.Add(New Insert_Pair("unit", Unit))
        List.Add(New Insert_Pair("price_in", Price_In))
        List.Add(New Insert_Pair("price_out", Price_Out))
        List.Add(New Insert_Pair("tax_in", Tax_In))
        List.Add(New Insert_Pair("tax_out", Tax_Out))
        List.Add(New Insert_Pair("peaces_in_packet", Peaces_In_Packet))
        List.Add(New Insert_Pair("dimension_w", DW))
        List.Add(New Insert_Pair("dimension_x", DX))
        List.Add(New Insert_Pair("dimension_y", DY))
        List.Add(New Insert_Pair("dimension_z", DZ))
        List.Add(New Insert_Pair("group_id", Group_ID))
        ' The flag getters never return Nothing, so CInt always gets a value. VB converts True to
        ' -1 and False to 0.
        List.Add(New Insert_Pair("is_home_made", CInt(Is_Home_Made)))
        List.Add(New Insert_Pair("is_service", CInt(Is_Service)))
        List.Add(New Insert_Pair("is_repro", CInt(Is_Repro)))
        List.Add(New Insert_Pair("producer_company", Producer_Company))
        List.Add(New Insert_Pair("producer_address", Producer_Address))
        List.Add(New Insert_Pair("producer_country", Producer_Country))
        List.Add(New Insert_Pair("importer_company", Importer))
        List.Add(New Insert_Pair("importer_address", Importer_Address))
        List.Add(New Insert_Pair("composition", Composition))
        List.Add(New Insert_Pair("min_quantity", Min_Quantity))

        Dim Data As New Insert_Data With {
            .Table = Table,
            .List = List,
            .Database = XX.Parent_Connection.Database
        }

        ' The request carries the connection's user and the Insert operation type. The server
        ' address is supplied at each send.
        Dim Input As New Data_In(XX.Parent_Connection.User, Operation_Type.Insert) With {.Insert_Data = Data}

Retry:
        Dim Output As Data_Out = Get_Data(Input, XX.Parent_Connection.Server_Address)

        If Not Output.Success Then
            ' If Solved_Exception returns True, the identical request is sent again from Retry.
            ' Otherwise the server's message is wrapped and thrown.
            If XX.Solved_Exception(New Exception(Output.Message)) Then GoTo Retry

            Throw New Exception("Failed to insert new article. Reason: " & vbCrLf & Output.Message)
        End If

        ' A missing Last_Insert_ID becomes 0 and counts as unconfirmed. ID is assigned only after
        ' a positive value comes back.
        Dim NewID As Int32 = Output.Last_Insert_ID.GetValueOrDefault()

        If NewID <= 0 Then Throw New Exception("The new article was not confirmed by the database.")

        ID = NewID

        Return NewID
    End Function

    ''' <summary>
    ''' True when the typed barcode is not blank and differs from the stored one.
    ''' </summary>
    Public Function HasBarcodeChangePreview(ByVal NewBarcode As String) As Boolean
        ' Only the input is trimmed, and a Nothing stored barcode counts as "". For example,
        ' stored "123" with typed " 123 " gives False, and stored Nothing with typed "5" gives
        ' True.
        Return Not String.IsNullOrWhiteSpace(NewBarcode) AndAlso NewBarcode.Trim() <> If(Barcode, "")
    End Function

    Public Sub UpdateBarcode(ByVal NewBarcode As String)
        Try
            Dim Table As String = String.Format("{0}articles", XX.Prefix)
            ' Updates the row matching this ID in the prefixed articles table, so ID must already
            ' be set, e.g. by InserNew. The barcode is sent exactly as passed, without trimming.
            Dim Result = XX.Update_Tables(New List(Of String) From {Table}, ID, Nothing, New List(Of Insert_Pair) From {New Insert_Pair("barcode", NewBarcode)})
            If Not Result.Success Then Throw New Exception(Result.Message)

        Catch ex As Exception
            ' A failure whose message starts with "Duplicate" is looked up in the company's loaded
            ' articles. If an article there has the same barcode, its name goes into a clearer
            ' message. Otherwise, and for every other error, the original exception is rethrown
            ' with its stack intact.
            If ex.Message.StartsWith("Duplicate") = True Then
                Dim Fund = XX.Articles.List.Find(Function(x) x.Barcode = NewBarcode)
                If Fund Is Nothing Then Throw
                Throw New Exception("Barcode '" & NewBarcode & "' is registered on article in you list, known as: '" & Fund.Name & "'.")

            End If
            Throw
        End Try
    End Sub

    Function GetVariations() As Variations
        ' With no company attached there is nothing to look up, so Nothing is returned.
        If XX Is Nothing Then Return Nothing

        Try
            Dim Related As List(Of Article_Variation) = XX.Articles.Variations.List.FindAll(Function(x) x.Article_ID = ID)

        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    Public Sub AddVariation()
        ' Adds a variation row holding only this article's ID to the prefixed article_variations
        ' table, through the company's RunQuery. ID is concatenated as a plain integer.
        XX.RunQuery("insert into " & XX.Prefix & "article_variations (article_id) values (" & ID & ")", "", "")
    End Sub
End Class
