''' <summary>
''' Holds a venue's data collections and printing settings, and sends bills and cash entries to the
''' data layer. Create_On_Tables turns a list of DocumentXItemKitchen lines into
''' Coffee_Bill_Item_Data_In records and registers them as one bill through
''' Zallavex_Module.Get_Data, handing back the bill number and UID. CumulatedItems builds a new list
''' in which matching lines of such a list are merged. Each settings property reads and writes
''' through GetSettings and SaveSettings, with a Friend backing field that holds the last value
''' seen. VnesiPriliv and VnesiOdliv add incoming and outgoing rows to financial_expenses, escaping
''' text through SqlText.
''' </summary>
Public Class SyneNo
    Inherits Company

    Public Hotels As Hotels
    Public Time_Range_Campaigns As Time_Range_Campaigns
    Public Rooms As Hotel_Rooms
    Public Tables As Tables
    Public Waiters As Waiters
    Public ActiveWaiter As Waiter

    Public On_Tables As On_Tables

    Public Settings As SyneNoSettings
    Public FinancialExpenses As Financial_Expenses
    Public FinancialExpensesGroups As Financial_Expense_Groups
    Public Table_Areas As Table_Areas
    ''' <summary>
    ''' These backing fields hold the value last read or saved by the matching public property.
    ''' Reading a field directly skips the stored-settings lookup, so it can differ from the stored
    ''' value until that property is read again.
    ''' </summary>
    Friend Property _DefaultThermalPrinter As Boolean
    Friend Property _DefaultThermalPrinterWidth As Integer
    Friend Property _PrinterKitchen As String
    Friend Property _PrinterShank As String
    Friend Property _PrinterA1 As String
    Friend Property _WaiterOnEnter As Integer
    Friend Property _MoreTicketPrints As Integer
    Friend Property _PostPrint As Boolean
    Friend Property _MaxNumberOfTickets As Integer
    Friend Property _OnTableCloseMustPrint As Boolean
    Friend Property _AllowThermalAfterNewBill As Boolean
    Friend Property _PrintOnClose As Boolean
    Friend Property _ShowDetailsOnTable As Boolean
    Friend Property _OnMainEnter As Boolean
    Friend Property _AutoPrintKitchen As Boolean
    Friend Property _AutoPrintShank As Boolean
    Friend Property _PrintPricesInKitchenTicket As Boolean
    Friend Property _PrintPricesInShankTicket As Boolean
    Friend Property _CutEmptinessInShankTicket As Boolean
    Friend Property _CutEmptinessInKitchenTicket As Boolean
    Friend Property _PrintByGroups As Integer

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Passes Nothing as the base class's first argument, along with the connection.
    ''' Create_On_Tables later needs Parent_Connection and its User to be set, and throws otherwise.
    ''' </summary>
    Public Sub New(ByVal Connection As User_Connection)
        MyBase.New(Nothing, Connection)
    End Sub

    ''' <summary>
    ''' A document line that also carries table-service data: whether it goes to the kitchen, plus
    ''' the table, the waiter and the times. CumulatedItems copies only Is_Kitchen from these extra
    ''' properties into the lines it creates.
    ''' </summary>
    Class DocumentXItemKitchen
        Inherits DocumentXItem

        Public Property Is_Kitchen As Boolean
        Public Property Table_Number As Integer
        Public Property Waiter As Waiter
        Public Property Table As Table
        Public Property Created As Date
        Public Property Closed As Date

        Public Sub New()

        End Sub

        Public Sub New(ByVal Company As Company)
            MyBase.New(Nothing, Company)
        End Sub

    End Class

    ''' <summary>
    ''' Registers one bill for a table and returns its number and UID through the ByRef arguments,
    ''' which are left untouched if any step throws. Checks run in this order: table number,
    ''' connection, user, waiter, so the first one that fails decides the message. An empty List
    ''' still reaches the data layer, as a bill with no items.
    ''' </summary>
    Friend Sub Create_On_Tables(ByVal TableName As String, ByVal Waiter As Waiter, ByVal Table_Number As Integer, ByVal Client As Client, ByVal List As List(Of SyneNo.DocumentXItemKitchen), ByVal BillDate As Date, ByVal Note As String, ByVal PCName As String, ByVal Fiscal As Boolean, ByVal IsRashod As Boolean, ByVal RashodNote As String, ByVal IsGratis As Boolean, ByVal GratisNote As String, ByRef BillNumber As Integer, ByRef UID As Integer)

        If Table_Number <= 0 Then Throw New Exception("Table number can not be 0")
        If Parent_Connection Is Nothing Then Throw New Exception("No active connection")
        If Parent_Connection.User Is Nothing Then Throw New Exception("No active user")
        If Waiter Is Nothing Then Throw New Exception("Waiter is required")

        Dim ItemsList As New List(Of Coffee_Bill_Item_Data_In)
        For Each item In List
            Dim Item_Note As String = ""
            Dim Quantity As Decimal
            Dim Price_In As Decimal
            Dim Price_Out As Decimal
            Dim Price_Out_Base As Decimal
            Dim Group_ID As Integer
            Dim Tax_Out As Integer

            ' Each field is read in its own Try, so a null Article or an empty price stops only
            ' that one read and the item is still sent. Item_Note starts at "" for every item.
            ' Article_ID is read outside these blocks, so a failure there stops the whole call.
            Try
                Quantity = item.Quantity
            Catch ex As Exception

            End Try
            Try
                Price_In = item.Price_In.Value
            Catch ex As Exception

            End Try
            Try
                Price_Out = item.Price_Out.Value
            Catch ex As Exception

            End Try
            Try
                Price_Out_Base = item.Price_Out_Base
            Catch ex As Exception

            End Try
            Try
                Group_ID = item.Article.Group_ID.Value
            Catch ex As Exception

            End Try
            Try
                Tax_Out = item.Article.Tax_Out.Value
            Catch ex As Exception

            End Try
            Try
                Item_Note = item.Note
            Catch ex As Exception

            End Try
            Dim Coffee_Bill_Item_Data_In As New Coffee_Bill_Item_Data_In With {.Article_ID = item.Article_ID, .Article_Group_ID = Group_ID, .Quantity = Quantity, .Price_In = Price_In, .Price_Out_Base = Price_Out_Base, .Price_Out = Price_Out, .Tax_Out = Tax_Out, .Note = Item_Note}
            ItemsList.Add(Coffee_Bill_Item_Data_In)
        Next

        ' A missing Client is sent as Client_ID 0, and the database name comes from the current
        ' connection.
        Dim Coffee_Bill_Data_In As New Coffee_Bill_Data_In With {.Database = Parent_Connection.Database, .Table_Name = TableName, .Waiter_ID = Waiter.ID, .Table_Number = Table_Number, .Client_ID = If(Client Is Nothing, 0, Client.ID), .Bill_Date = BillDate, .Note = Note, .PC_Name = PCName, .Fiscal = Fiscal, .Rashod = IsRashod, .Rashod_Note = RashodNote, .Gratis = IsGratis, .Gratis_Note = GratisNote, .Items = ItemsList}
        ' The request is made as the current connection's user, and
        ' Operation_Type.Register_Coffee_Bill selects bill registration.
        Dim Data_Out As Data_Out = Zallavex_Module.Get_Data(New Data_In(Parent_Connection.User, Operation_Type.Register_Coffee_Bill) With {.Coffee_Bill_Data = Coffee_Bill_Data_In}, "")
        ' The reply is checked in steps: nothing returned, then a reported failure (its Message,
        ' or fixed text when that is Nothing), then no Coffee_Bill_Result, then no Bill_Number.
        If Data_Out Is Nothing Then Throw New Exception("No data returned from get_data")
        If Not Data_Out.Success Then Throw New Exception(If(Data_Out.Message, "Coffee bill registration failed"))
        If Data_Out.Coffee_Bill_Result Is Nothing Then Throw New Exception("Coffee_Bill_Result was not returned")
        If Not Data_Out.Coffee_Bill_Result.Bill_Number.HasValue Then
            ' For a missing bill number, the message comes from Coffee_Bill_Result.Message unless
            ' that is blank, and otherwise from Data_Out.Message. The fixed text is used only when
            ' the chosen message is Nothing.
            Dim ErrorMessage As String = Data_Out.Coffee_Bill_Result.Message
            If String.IsNullOrWhiteSpace(ErrorMessage) Then ErrorMessage = Data_Out.Message
            Throw New Exception(If(ErrorMessage, "Coffee bill registration did not return Bill_Number"))
        End If

        BillNumber = Data_Out.Coffee_Bill_Result.Bill_Number
        ' UID may be absent from the result and then becomes 0. A missing Bill_Number was already
        ' rejected above, so BillNumber always gets a real value here.
        UID = Data_Out.Coffee_Bill_Result.UID.GetValueOrDefault()

    End Sub

    Public Sub AddTotalPrintedCount(ByVal Bill As String)
    End Sub

    ''' <summary>
    ''' Returns every row and column of after_print_table as a DataTable through GetRecords.
    ''' </summary>
    Public Function GetAfterPrintComments() As DataTable
        Return GetRecords("select * from after_print_table")
    End Function

    Public Function GetHotelReservations(ByVal FromDate As Date, ByVal ToDate As Date) As Hotel_Reservations

        Dim Hotel_Reservations As Hotel_Reservations
    End Function

    Public Sub Cancel_Hotel_Reservation(ByVal ID As Integer, ByVal FromForm As String)
        Dim Room As Hotel_Room = Rooms.List.Find(Function(x) x.ID = ID)
        Dim dtt As DataTable = GetRecords("select * from hotel_reservations where id = " & ID)
        If dtt.Rows.Count = 0 Then
            Throw New Exception("Reservation does not exist in the system" & ControlChars.NewLine & "It is possible that the reservation has been previously deleted or you have given wrong deletion parameters.")
        End If

    End Sub

    Public Sub FixConnectionLimit()
        ' Sends two statements in one RunQuery call, and both change the server's global values
        ' rather than this session's values.
        RunQuery("set global max_connections = 1000; set global wait_timeout = 10", "", "")
    End Sub

    ''' <summary>
    ''' Every settings property follows the same pattern. The getter always rereads the stored value
    ''' and refreshes the backing field. The setter reads it through the getter and saves only when
    ''' the value differs from the stored one.
    ''' </summary>
    Public Property DefaultThermalPrinter As Boolean
        Get
            _DefaultThermalPrinter = GetSettings("default thermal printer", 0)
            Return _DefaultThermalPrinter
        End Get
        Set(value As Boolean)
            If value <> DefaultThermalPrinter Then
                SaveSettings("default thermal printer", value)
                _DefaultThermalPrinter = value
            End If
        End Set
    End Property

    Public Property DefaultThermalPrinterWidth As Integer
        Get
            _DefaultThermalPrinterWidth = GetSettings("default thermal printer width", 0)
            Return _DefaultThermalPrinterWidth
        End Get
        Set(value As Integer)
            If value <> DefaultThermalPrinterWidth Then
                SaveSettings("default thermal printer width", value)
                _DefaultThermalPrinterWidth = value
            End If
        End Set
    End Property

    Public Property PrinterKitchen As String
        Get
            _PrinterKitchen = GetSettings("printer kitchen", "")
            Return _PrinterKitchen
        End Get
        Set(value As String)
            If value <> PrinterKitchen Then
                SaveSettings("printer kitchen", value)
                _PrinterKitchen = value
            End If
        End Set
    End Property

    Public Property PrinterShank As String
        Get
            _PrinterShank = GetSettings("printer shank", "")
            Return _PrinterShank
        End Get
        Set(value As String)
            If value <> PrinterShank Then
                SaveSettings("printer shank", value)
                _PrinterShank = value
            End If
        End Set
    End Property

    Public Property PrinterA1 As String
        Get
            _PrinterA1 = GetSettings("printer A1", "")
            Return _PrinterA1
        End Get
        Set(value As String)
            If value <> PrinterA1 Then
                SaveSettings("printer A1", value)
                _PrinterA1 = value
            End If
        End Set
    End Property

    Public Property WaiterOnEnter As Integer
        Get
            _WaiterOnEnter = GetSettings("waiter on enter", 0)
            Return _WaiterOnEnter
        End Get
        Set(value As Integer)
            If value <> WaiterOnEnter Then
                SaveSettings("waiter on enter", value)
                _WaiterOnEnter = value
            End If
        End Set
    End Property

    Public Property MoreTicketPrints As Integer
        Get
            _MoreTicketPrints = GetSettings("more ticket prints", 0)
            Return _MoreTicketPrints
        End Get
        Set(value As Integer)
            If value <> MoreTicketPrints Then
                SaveSettings("more ticket prints", value)
                _MoreTicketPrints = value
            End If
        End Set
    End Property

    Public Property PostPrint As Boolean
        Get
            _PostPrint = GetSettings("post print", False)
            Return _PostPrint
        End Get
        Set(value As Boolean)
            If value <> PostPrint Then
                SaveSettings("post print", value)
                _PostPrint = value
            End If
        End Set
    End Property

    Public Property MaxNumberOfTickets As Integer
        Get
            _MaxNumberOfTickets = GetSettings("max number of tickets", 1)
            Return _MaxNumberOfTickets
        End Get
        Set(value As Integer)
            If value <> MaxNumberOfTickets Then
                SaveSettings("max number of tickets", value)
                _MaxNumberOfTickets = value
            End If
        End Set
    End Property

    Public Property OnTableCloseMustPrint As Boolean
        Get
            _OnTableCloseMustPrint = GetSettings("on table close must print", True)
            Return _OnTableCloseMustPrint
        End Get
        Set(value As Boolean)
            If value <> OnTableCloseMustPrint Then
                SaveSettings("on table close must print", value)
                _OnTableCloseMustPrint = value
            End If
        End Set
    End Property

    Public Property AllowThermalAfterNewBill As Boolean
        Get
            _AllowThermalAfterNewBill = GetSettings("allow thermal after new bill", 1)
            Return _AllowThermalAfterNewBill
        End Get
        Set(value As Boolean)
            If value <> AllowThermalAfterNewBill Then
                SaveSettings("allow thermal after new bill", value)
                _AllowThermalAfterNewBill = value
            End If
        End Set
    End Property

    Public Property PrintOnClose As Boolean
        Get
            _PrintOnClose = GetSettings("print on close", 1)
            Return _PrintOnClose
        End Get
        Set(value As Boolean)
            If value <> PrintOnClose Then
                SaveSettings("print on close", value)
                _PrintOnClose = value
            End If
        End Set
    End Property

    Public Property ShowDetailsOnTable As Boolean
        Get
            _ShowDetailsOnTable = GetSettings("show details on table", 1)
            Return _ShowDetailsOnTable
        End Get
        Set(value As Boolean)
            If value <> ShowDetailsOnTable Then
                SaveSettings("show details on table", value)
                _ShowDetailsOnTable = value
            End If
        End Set
    End Property

    Public Property OnMainEnter As Boolean
        Get
            _OnMainEnter = GetSettings("on main enter", 1)
            Return _OnMainEnter
        End Get
        Set(value As Boolean)
            If value <> OnMainEnter Then
                SaveSettings("on main enter", value)
                _OnMainEnter = value
            End If
        End Set
    End Property

    Public Property AutoPrintKitchen As Boolean
        Get
            _AutoPrintKitchen = GetSettings("auto print kitchen", 0)
            Return _AutoPrintKitchen
        End Get
        Set(value As Boolean)
            If value <> AutoPrintKitchen Then
                SaveSettings("auto print kitchen", value)
                _AutoPrintKitchen = value
            End If
        End Set
    End Property

    Public Property AutoPrintShank As Boolean
        Get
            _AutoPrintShank = GetSettings("auto print shank", 0)
            Return _AutoPrintShank
        End Get
        Set(value As Boolean)
            If value <> AutoPrintShank Then
                SaveSettings("auto print shank", value)
                _AutoPrintShank = value
            End If
        End Set
    End Property

    Public Property PrintPricesInKitchenTicket As Boolean
        Get
            _PrintPricesInKitchenTicket = GetSettings("print prices in kitchen ticket", 0)
            Return _PrintPricesInKitchenTicket
        End Get
        Set(value As Boolean)
            If value <> PrintPricesInKitchenTicket Then
                SaveSettings("print prices in kitchen ticket", value)
                _PrintPricesInKitchenTicket = value
            End If
        End Set
    End Property

    Public Property PrintPricesInShankTicket As Boolean
        Get
            _PrintPricesInShankTicket = GetSettings("print prices in shank ticket", 0)
            Return _PrintPricesInShankTicket
        End Get
        Set(value As Boolean)
            If value <> PrintPricesInShankTicket Then
                SaveSettings("print prices in shank ticket", value)
                _PrintPricesInShankTicket = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' The key text here must match exactly what was saved before; changing it would leave earlier
    ''' saved values unread.
    ''' </summary>
    Public Property CutEmptinessInShankTicket As Boolean
        Get
            _CutEmptinessInShankTicket = GetSettings("cut emptines in shank ticket", 0)
            Return _CutEmptinessInShankTicket
        End Get
        Set(value As Boolean)
            If value <> CutEmptinessInShankTicket Then
                SaveSettings("cut emptines in shank ticket", value)
                _CutEmptinessInShankTicket = value
            End If
        End Set
    End Property

    Public Property CutEmptinessInKitchenTicket As Boolean
        Get
            _CutEmptinessInKitchenTicket = GetSettings("cut emptiness in kitchen ticket", 0)
            Return _CutEmptinessInKitchenTicket
        End Get
        Set(value As Boolean)
            If value <> CutEmptinessInKitchenTicket Then
                SaveSettings("cut emptiness in kitchen ticket", value)
                _CutEmptinessInKitchenTicket = value
            End If
        End Set
    End Property

    Public Property PrintByGroups As Integer
        Get
            _PrintByGroups = GetSettings("print by groups", 0)
            Return _PrintByGroups
        End Get
        Set(value As Integer)
            If value <> PrintByGroups Then
                SaveSettings("print by groups", value)
                _PrintByGroups = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Builds a new list in which each line of OldList is merged into the first earlier entry with
    ''' the same Article.ID and an equal Price_Out, provided the notes match or either quantity is
    ''' negative. Lines with no match become new entries in their original order. An empty OldList
    ''' gives an empty list.
    ''' </summary>
    Public Function CumulatedItems(ByVal OldList As List(Of DocumentXItemKitchen)) As List(Of DocumentXItemKitchen)
        Dim NewList As New List(Of DocumentXItemKitchen)
        For Each item In OldList
            Dim Added As Boolean = False
            ' Example, all for article A at price 5: (2, note ""), (1, note ""), (1, note "no
            ' ice"), (-1, note "no ice"). The first makes entry E1. The second matches E1 by note
            ' and goes to E1.AddQuantity(1). The third differs from E1 in note and neither
            ' quantity is negative, so it makes E2. The fourth reaches E1 first, and its quantity
            ' of -1 merges it there, not into E2.
            For Each InItem In NewList
                Dim Same As Boolean?
                If item.Article.ID <> InItem.Article.ID Then
                    Same = False
                Else
                    If item.Price_Out Is Nothing AndAlso InItem.Price_Out Is Nothing Then
                        ' When both prices are missing, Same stays Nothing, which the check below
                        ' treats as no match. Such lines therefore always keep separate entries.
                        Same = Nothing
                    Else
                        Same = item.Price_Out = InItem.Price_Out
                    End If
                End If
                If Same IsNot Nothing AndAlso Same Then
                    ' A negative quantity on either side merges the lines even when the notes
                    ' differ, and always into the first matching entry in NewList.
                    If item.Note = InItem.Note Or item.Quantity < 0 Or InItem.Quantity < 0 Then
                        InItem.AddQuantity(item.Quantity)
                        Added = True
                        Exit For
                    End If
                End If
            Next
            If Not Added Then
                ' New entries copy only these six fields, so Waiter, Table, Price_In and the dates
                ' are not carried over. AddQuantity is only ever called on these copies, so
                ' OldList's own lines are not changed by it.
                Dim NewItem As SyneNo.DocumentXItemKitchen = New SyneNo.DocumentXItemKitchen(Me) With {.Article_ID = item.Article_ID, .Price_Out = item.Price_Out, .Note = item.Note, .Quantity = item.Quantity, .Is_Kitchen = item.Is_Kitchen, .Tax_Out = item.Tax_Out}
                NewList.Add(NewItem)
            End If
        Next
        Return NewList
    End Function

    ''' <summary>
    ''' Escapes a value for use between single quotes in the MySQL text built below, and treats
    ''' Nothing as an empty string.
    ''' </summary>
    Private Shared Function SqlText(ByVal Value As String) As String
        Return Global.MySql.Data.MySqlClient.MySqlHelper.EscapeString(If(Value, ""))
    End Function

    ''' <summary>
    ''' Adds one row to financial_expenses with Suma in the incoming column, recording the waiter,
    ''' group, sub-type, the user who entered it and a note. Text values go through SqlText, and
    ''' numbers are written as they are.
    ''' </summary>
    Public Sub VnesiPriliv(ByVal Datum As Date, ByVal Kelnerid As Integer, ByVal KelnerDSP As String, ByVal GrupaID As Integer, ByVal SubTip As Integer, ByVal SubID As Integer, ByVal SubDSP As String, ByVal user_id As Integer, ByVal UserDSP As String, ByVal Suma As Integer, ByVal Zabeleska As String)

        Dim Dodatok_Sekogas As String = ""
        ' For a day other than today, systime is written as Datum's day (DateToSql keeps the date
        ' only), so a Datum at 10:00 on the 5th is stored on the 5th. For today, systime is left out
        ' of the insert.
        If Datum.Date <> Date.Now.Date Then
            Dodatok_Sekogas = "systime = '" & DateToSql(Datum.Date.AddHours(23)) & "', "
        End If

        ' Any failure of this insert is passed on to the caller.
        Try
            RunQuery("insert into financial_expenses " & _
                "set " & Dodatok_Sekogas & "" & _
                "waiter_id = " & Kelnerid & ", " & _
                "waiter_dsp = '" & SqlText(KelnerDSP) & "', " & _
                "group_id = '" & GrupaID & "', " & _
                "sub_type = '" & SubTip & "', " & _
                "sub_id = '" & SubID & "', " & _
                "sub_type_dsp = '" & SqlText(SubDSP) & "', " & _
                "user_id = " & user_id & ", " & _
                "user_dsp = '" & SqlText(UserDSP) & "', " & _
                "incoming = " & Suma & ", " & _
                "note = '" & SqlText(Zabeleska) & "'", "", "")
        Catch ex As Exception
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Writes the same row as VnesiPriliv, but with Suma in the outgoing column. It uses the same
    ''' systime rule for days other than today, and a failed insert reaches the caller directly.
    ''' </summary>
    Public Sub VnesiOdliv(ByVal Datum As Date, ByVal Kelnerid As Integer, ByVal KelnerDSP As String, ByVal GrupaID As Integer, ByVal SubTip As Integer, ByVal SubID As Integer, ByVal SubDSP As String, ByVal user_id As Integer, ByVal UserDSP As String, ByVal Suma As Integer, ByVal Zabeleska As String)
        Dim Dodatok_Sekogas As String = ""
        If Datum.Date <> Date.Now.Date Then
            Dodatok_Sekogas = "systime = '" & DateToSql(Datum.Date.AddHours(23)) & "', "
        End If
        RunQuery("insert into financial_expenses " & _
                "set " & Dodatok_Sekogas & "" & _
                "waiter_id = " & Kelnerid & ", " & _
                "waiter_dsp = '" & SqlText(KelnerDSP) & "', " & _
                "group_id = '" & GrupaID & "', " & _
                "sub_type = '" & SubTip & "', " & _
                "sub_id = '" & SubID & "', " & _
                "sub_type_dsp = '" & SqlText(SubDSP) & "', " & _
                "user_id = " & user_id & ", " & _
                "user_dsp = '" & SqlText(UserDSP) & "', " & _
                "outgoing = " & Suma & ", " & _
                "note = '" & SqlText(Zabeleska) & "'", "", "")
    End Sub

End Class
