''' <summary>
''' Holds one warrant: header values (IDs, number, group, date, note) plus a Warrant_Items list of
''' lines with incoming and outgoing amounts, all tied to the Company passed in. Totals, the balance
''' and a per-account summary are recomputed from Items.List on every read, so they reflect unsaved
''' edits too. Every table is chosen by Year when it is positive, otherwise by the year of
''' Warrant_Date. A typical path fills Items through ReadItems, Correct_Warrant or the Data_In
''' constructor, edits Items.List, calls Update to store the header and lines, and calls
''' Correct_Warrant to store the totals.
''' </summary>
Public Class Warrant

    Public XX As Company
    Public FX As Accountant

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Starts with an empty line list; UID 0 ties it to no stored warrant, and year 0 makes the
    ''' list fall back to the current year until ReadItems or Correct_Warrant rebuilds it.
    ''' </summary>
    Public Sub New(Accountant As Accountant, Company As Company)
        XX = Company
        FX = Accountant
        Items = New Warrant_Items(XX, 0, 0)
    End Sub

    ''' <summary>
    ''' Builds a warrant from a request and the server's reply to it: ID, UID and Number come from
    ''' Data_Out, while the lines, group and date come from Data_In, and each line is stamped with
    ''' the connection user's ID.
    ''' </summary>
    Public Sub New(Accountant As Accountant, Company As Company, Data_In As Data_In, Data_Out As Data_Out)

        XX = Company
        FX = Accountant

        With Data_In.Financial_Warrant_Data
            ID = Data_Out.Last_Insert_ID.Value
            UID = Data_Out.First_UID.Value
            Number = Data_Out.First_Number.Value

            ' Year has not been assigned yet, so it is 0 here and the line list uses the year of
            ' the incoming warrant date.
            Items = New Warrant_Items(XX, UID, If(Year <= 0, .Warrant_Date.Year, Year))

            For Each item In Data_In.Financial_Warrant_Data.Items
                Dim WI As New Warrant_Item With {
                    .Account_X = item.Account_X,
                    .Document_Date = item.Document_Date,
                    .Document_Description = item.Document_Description,
                    .Document_Number = item.Document_Number,
                    .Incoming = item.Incoming,
                    .Outgoing = item.Outgoing,
                    .Sub_Account_ID = item.Sub_Account_ID,
                    .Sub_Account_Type = item.Sub_Account_Type,
                    .Note = item.Note,
                    .user_id = Company.Parent_Connection.User.ID
                }
                Items.List.Add(WI)
            Next

            Group = .Group
            Warrant_Date = .Warrant_Date

        End With

    End Sub
    Public Property ID As Integer
    Public Property UID As Integer
    Public Property Group As String
    Public Property Sub_Group As String
    Public Property Year As Integer
    Public Property Number As Integer
    Public Property Group_Number As Integer

    ''' <summary>
    ''' Empty, DBNull or unparsable amounts count as 0 through ToDecimal.
    ''' </summary>
    Public ReadOnly Property Outgoing As Decimal
        Get
            Return Items.List.Sum(Function(x) ToDecimal(x.Outgoing))
        End Get

    End Property
    Public ReadOnly Property Incoming As Decimal
        Get
            Return Items.List.Sum(Function(x) ToDecimal(x.Incoming))
        End Get
    End Property
    ''' <summary>
    ''' A balanced warrant yields DBNull instead of 0, e.g. 100 in and 100 out gives DBNull, while
    ''' 100 in and 40 out gives 60.
    ''' </summary>
    Public ReadOnly Property Difference As Object
        Get
            Return If(Incoming - Outgoing <> 0, Incoming - Outgoing, DBNull.Value)
        End Get
    End Property
    ''' <summary>
    ''' Same difference, but 0 is returned as is and a larger outgoing side gives a negative value.
    ''' </summary>
    Public ReadOnly Property Difference_Abs As Object
        Get
            Return Incoming - Outgoing
        End Get
    End Property
    Public Property Warrant_Date As Date
    Public Property user_id As Integer
    Public Property PC_Name As String
    Public Property Note As String
    Public Property Items As Warrant_Items

    ''' <summary>
    ''' Builds one summary entry per distinct account, sorted by account, holding the line count and
    ''' summed amounts, e.g. lines A in 100, A in 50 and B out 20 give A with count 2, Incoming 150
    ''' and Outgoing DBNull, then B with count 1, Incoming DBNull and Outgoing 20.
    ''' </summary>
    Public ReadOnly Property Sumed_Items As Warrant_Items
        Get

            Dim SI As New Warrant_Items(XX, 0, 0)
            For Each Item In Items.List
                Dim Exist As Boolean = False
                ' Exist ends True only when a matching account was found before Exit For.
                For Each SSUI In SI.List
                    Exist = False
                    If SSUI.Account_X = Item.Account_X Then
                        Exist = True
                        Exit For
                    End If
                Next
                If Not Exist Then
                    Dim SUI As New Warrant_Item With {
                        .Account_X = Item.Account_X
                    }
                    SI.List.Add(SUI)
                End If
            Next
            SI.List.Sort(Function(x, y) x.Account_X.CompareTo(y.Account_X))
            For Each SSUI In SI.List
                Dim TempItems = Items.List.FindAll(Function(x) x.Account_X = SSUI.Account_X)
                SSUI.Items_Count = TempItems.Count
                ' Nothing and blank amounts are dropped before summing, and a total of 0 becomes
                ' DBNull, as Warrant_Items.Read does for single lines.
                SSUI.Incoming = TempItems.FindAll(Function(x) x.Incoming IsNot Nothing AndAlso x.Incoming.ToString <> "").Sum(Function(x) ToDecimal(x.Incoming))
                If SSUI.Incoming.ToString = 0 Then SSUI.Incoming = DBNull.Value
                SSUI.Outgoing = TempItems.FindAll(Function(x) x.Outgoing IsNot Nothing AndAlso x.Outgoing.ToString <> "").Sum(Function(x) ToDecimal(x.Outgoing))
                If SSUI.Outgoing.ToString = 0 Then SSUI.Outgoing = DBNull.Value
            Next

            Return SI
        End Get
    End Property

    ''' <summary>
    ''' Reads the entries from the table of Year, or of Warrant_Date's year when Year is 0.
    ''' </summary>
    Public Sub ReadItems()
        ' Replaces Items with a fresh list, so lines not yet saved are discarded before the forced
        ' read.
        Items = New Warrant_Items(XX, UID, If(Year > 0, Year, Warrant_Date.Year))
        Items.Read(True)
    End Sub

    ''' <summary>
    ''' Sums the lines and, for a stored warrant, writes both totals to the warrant row; the totals
    ''' also go back through the ByRef arguments, so a warrant with UID 0 only computes them.
    ''' </summary>
    Public Sub Correct_Warrant(Optional ByRef Incoming As Decimal = 0, Optional ByRef Outgoing As Decimal = 0)

        If Items Is Nothing Then Items = New Warrant_Items(XX, UID, If(Year > 0, Year, Warrant_Date.Year))
        ' Lines already in memory, saved or not, are summed as they are; a read happens only when
        ' the list is empty and the warrant is stored.
        If Items.List.Count = 0 AndAlso UID > 0 Then Items.Read(True)
        Incoming = Items.List.Sum(Function(x) ToDecimal(x.Incoming))
        Outgoing = Items.List.Sum(Function(x) ToDecimal(x.Outgoing))

        If UID > 0 Then
            ' Invariant culture keeps the decimal point fixed, so 1234.5 is sent as 1234.5 and
            ' never as 1234,5.
            Dim Data_Out = XX.Update_Tables(New List(Of String) From {XX.Warrant_Table(If(Year > 0, Year, Warrant_Date.Year))}, Nothing, UID,
                                            New List(Of Insert_Pair) From {
                                                         New Insert_Pair("incoming", Incoming.ToString(Globalization.CultureInfo.InvariantCulture)),
                                                         New Insert_Pair("outgoing", Outgoing.ToString(Globalization.CultureInfo.InvariantCulture))
                                                         })
            If Not Data_Out.Success Then Throw New Exception("Error while correcting warrant totals:" & vbNewLine & Data_Out.Message)
        End If


    End Sub

    ''' <summary>
    ''' Stores the header and all lines. Lines with ID 0 are inserted, every other line is updated
    ''' by its ID, and any failed call throws.
    ''' </summary>
    Public Sub Update()

        Dim Values As New List(Of Insert_Pair) From {
            New Insert_Pair With {.Column = "warrant_date", .Value = DateToSql(Warrant_Date)}
        }

        ' The date goes to the item rows of this UID first, so every stored line carries the
        ' warrant's date, and the header is touched only when that succeeds.
        Dim Data_Out = XX.Update_Tables(New List(Of String) From {XX.Warrant_Items_Table(If(Year > 0, Year, Warrant_Date.Year))}, Nothing, UID, Values)
        If Data_Out.Success Then

            ' Values still holds warrant_date, so the header update sets the date together with
            ' group, sub group and note.
            Values.Add(New Insert_Pair With {.Column = "group", .Value = Group})
            Values.Add(New Insert_Pair With {.Column = "sub_group", .Value = Sub_Group})
            Values.Add(New Insert_Pair With {.Column = "note", .Value = Note})
            Data_Out = XX.Update_Tables(New List(Of String) From {XX.Warrant_Table(If(Year > 0, Year, Warrant_Date.Year))}, Nothing, UID, Values)
            If Not Data_Out.Success Then Throw New Exception("Error while updating warrant:" & vbNewLine & Data_Out.Message)

            For Each item In Items.List
                ' ID 0 marks a line not yet stored; it is inserted with the warrant's UID and
                ' Number, and the returned ID is kept so a later Update changes the row instead of
                ' inserting it again.
                If item.ID = 0 Then
                    Dim Val As New List(Of Insert_Pair)
                    Val.Add(New Insert_Pair With {.Column = "uid", .Value = UID})
                    Val.Add(New Insert_Pair With {.Column = "number", .Value = Number})
                    Val.Add(New Insert_Pair With {.Column = "sub_account_type", .Value = item.Sub_Account_Type})
                    ' sub_account_id is left out when blank, so the insert does not set that
                    ' column.
                    If item.Sub_Account_ID IsNot Nothing AndAlso item.Sub_Account_ID.ToString <> "" Then Val.Add(New Insert_Pair With {.Column = "sub_account_id", .Value = item.Sub_Account_ID})
                    Val.Add(New Insert_Pair With {.Column = "year", .Value = Year})
                    Val.Add(New Insert_Pair With {.Column = "account_x", .Value = item.Account_X})
                    Val.Add(New Insert_Pair With {.Column = "document_number", .Value = item.Document_Number})
                    Val.Add(New Insert_Pair With {.Column = "document_description", .Value = item.Document_Description})
                    Val.Add(New Insert_Pair With {.Column = "document_date", .Value = DateToSql(item.Document_Date)})
                    Val.Add(New Insert_Pair With {.Column = "warrant_date", .Value = DateToSql(Warrant_Date)})
                    ' New lines send the amounts as held, while existing lines send them through
                    ' ToDecimal in invariant culture, so a blank amount is stored as 0 on update.
                    Val.Add(New Insert_Pair With {.Column = "incoming", .Value = item.Incoming})
                    Val.Add(New Insert_Pair With {.Column = "outgoing", .Value = item.Outgoing})
                    Val.Add(New Insert_Pair With {.Column = "note", .Value = item.Note})
                    Val.Add(New Insert_Pair With {.Column = "user_id", .Value = XX.Parent_Connection.User.ID})

                    Dim Insert_Item As New Insert_Data With {
                .Database = XX.Database,
                .List = Val,
                .Table = XX.Warrant_Items_Table(If(Year > 0, Year, Warrant_Date.Year))
            }
                    Dim Data_Out_Item = Get_Data(New Data_In(XX.Parent_Connection.User, Operation_Type.Insert) With {.Insert_Data = Insert_Item}, XX.Parent_Connection.Server_Address)
                    If Data_Out_Item.Success Then
                        item.ID = Data_Out_Item.Last_Insert_ID.Value
                    Else
                        ' Throwing ends the loop, so the header and the lines before this one stay
                        ' written.
                        Throw New Exception("Error while inserting warrant item:" & vbNewLine & Data_Out_Item.Message)
                    End If
                Else
                    Dim Values_Item As New List(Of Insert_Pair)
                    Values_Item.Add(New Insert_Pair With {.Column = "sub_account_type", .Value = item.Sub_Account_Type})
                    Values_Item.Add(New Insert_Pair With {.Column = "sub_account_id", .Value = SafeValue(item.Sub_Account_ID)})
                    Values_Item.Add(New Insert_Pair With {.Column = "account_x", .Value = item.Account_X})
                    Values_Item.Add(New Insert_Pair With {.Column = "document_number", .Value = item.Document_Number})
                    Values_Item.Add(New Insert_Pair With {.Column = "document_description", .Value = item.Document_Description})
                    Values_Item.Add(New Insert_Pair With {.Column = "document_date", .Value = DateToSql(item.Document_Date)})
                    Values_Item.Add(New Insert_Pair With {.Column = "warrant_date", .Value = DateToSql(Warrant_Date)})
                    Values_Item.Add(New Insert_Pair With {.Column = "incoming", .Value = ToDecimal(item.Incoming).ToString(Globalization.CultureInfo.InvariantCulture)})
                    Values_Item.Add(New Insert_Pair With {.Column = "outgoing", .Value = ToDecimal(item.Outgoing).ToString(Globalization.CultureInfo.InvariantCulture)})
                    Values_Item.Add(New Insert_Pair With {.Column = "note", .Value = item.Note})
                    Dim Data_Update_Item = XX.Update_Tables(New List(Of String) From {XX.Warrant_Items_Table(If(Year > 0, Year, Warrant_Date.Year))}, item.ID, Nothing, Values_Item)
                    If Not Data_Update_Item.Success Then Throw New Exception("Error while updating warrant item:" & vbNewLine & Data_Update_Item.Message)
                End If

            Next

        Else
            Throw New Exception("Error while updating warrant:" & vbNewLine & Data_Out.Message)
        End If
    End Sub

    ''' <summary>
    ''' Tries the current culture first and the invariant culture second; Nothing, DBNull and text
    ''' neither can parse, such as "abc", give 0.
    ''' </summary>
    Private Shared Function ToDecimal(value As Object) As Decimal
        If value Is Nothing OrElse value Is DBNull.Value Then Return 0
        Dim d As Decimal
        If Decimal.TryParse(value.ToString, Globalization.NumberStyles.Any, Globalization.CultureInfo.CurrentCulture, d) Then Return d
        If Decimal.TryParse(value.ToString, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, d) Then Return d
        Return 0
    End Function
    ''' <summary>
    ''' Turns Nothing, DBNull and blank text into Nothing and everything else into its text.
    ''' </summary>
    Private Shared Function SafeValue(value As Object) As String
        If value Is Nothing OrElse value Is DBNull.Value Then Return Nothing
        If String.IsNullOrWhiteSpace(value.ToString) Then Return Nothing
        Return value.ToString
    End Function

End Class
