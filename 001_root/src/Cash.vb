' Keeps a cached, date-filtered list of cash register entries for the Company held in XX, and adds
' or deletes entries through that company's connection. Read fills List from the prefixed
' cash_register table and attaches XX to each item so that its Client and Currency lookups work.
' NewIncoming and NewOutgoing take the next number from XX, build an insert request and send it
' with Get_Data. Inserts and deletes do not change List, so callers must call Read with Reload
' True to see the change.
Imports Newtonsoft.Json

Public Class Cash

    ''' <summary>
    ''' Set by the constructor and copied into each item loaded by Read.
    ''' </summary>
    Public XX As Company

    ''' <summary>
    ''' Nothing until the first Read, then ordered with the highest ID first.
    ''' </summary>
    Public List As List(Of Cash_Item)

    Public Sub New(Company As Company)
        XX = Company
    End Sub

    Public Sub Read(Reload As Boolean, FromDate As Date, ToDate As Date)
        ' An empty list also triggers a query, so a range with no entries queries again on every
        ' call even when Reload is False. With a non-empty list, new dates are ignored unless
        ' Reload is True.
        If Reload OrElse List Is Nothing OrElse List.Count <= 0 Then
            Dim tbl_cash_register = $"{XX.Prefix}cash_register"
            ' BETWEEN includes both ends, so entries dated on FromDate and on ToDate are both
            ' returned.
            List = JsonConvert.DeserializeObject(Of List(Of Cash_Item))(XX.Parent_Connection.Get_Records(tbl_cash_register, $"date between '{DateToSql(FromDate)}' and '{DateToSql(ToDate)}'", "", ""))

            List = List.OrderByDescending(Function(article) article.ID).ToList
            For Each item In List
                ' Items are deserialized without XX, and Client, Client_Name and Currency on
                ' Cash_Item dereference it.
                item.XX = XX
            Next
        End If
    End Sub

    Public Function NewIncoming(client_id As Integer, Amount As Decimal, Payment_Date As Date, For_UID As Integer, Note As String, Currency As Currency, CurrencyRate As Decimal) As Data_Out
        ' The number is reserved before the insert and is also returned in First_Number, so a
        ' number of 57 is written to the number column and to the result.
        Dim newNumber As Integer = XX.Get_Next_Number("cash in", 1)

        ' Only the incoming column is set, and outgoing is left to the database. Currency must not
        ' be Nothing because its ID is read here.
        Dim insert_data As Insert_Data = New Insert_Data With {
            .Database = XX.Parent_Connection.Database,
            .Table = "cash_register",
            .List = New List(Of Insert_Pair) From {
                New Insert_Pair("number", CStr(newNumber)),
                New Insert_Pair("client_id", CStr(client_id)),
                New Insert_Pair("incoming", CStr(Amount)),
                New Insert_Pair("user_id", CStr(XX.Parent_Connection.User.ID)),
                New Insert_Pair("date", DateToSql(Payment_Date)),
                New Insert_Pair("uid", CStr(For_UID)),
                New Insert_Pair("note", Note),
                New Insert_Pair("pc_name", "- / -"),
                New Insert_Pair("foreign_currency_id", CStr(Currency.ID)),
                New Insert_Pair("foreign_currency_rate", CStr(CurrencyRate))
            }
        }

        Dim data_in As Data_In = New Data_In(XX.Parent_Connection.User, Operation_Type.Insert) With {
            .Insert_Data = insert_data
        }

        ' Apart from First_Number, Get_Data's result is returned unchanged, and List is not
        ' updated.
        Dim data_out As Data_Out = Get_Data(data_in, XX.Parent_Connection.Server_Address)
        data_out.First_Number = newNumber
        Return data_out
    End Function

    Public Function NewOutgoing(client_id As Integer, Amount As Decimal, Payment_Date As Date, For_UID As Integer, Note As String, Currency As Currency, CurrencyRate As Decimal) As Data_Out
        ' Works like NewIncoming, but uses its own "cash out" counter and writes the amount to the
        ' outgoing column.
        Dim newNumber As Integer = XX.Get_Next_Number("cash out", 1)

        Dim insert_data As Insert_Data = New Insert_Data With {
            .Database = XX.Parent_Connection.Database,
            .Table = "cash_register",
            .List = New List(Of Insert_Pair) From {
                New Insert_Pair("number", CStr(newNumber)),
                New Insert_Pair("client_id", CStr(client_id)),
                New Insert_Pair("outgoing", CStr(Amount)),
                New Insert_Pair("user_id", CStr(XX.Parent_Connection.User.ID)),
                New Insert_Pair("date", DateToSql(Payment_Date)),
                New Insert_Pair("uid", CStr(For_UID)),
                New Insert_Pair("note", Note),
                New Insert_Pair("pc_name", "- / -"),
                New Insert_Pair("foreign_currency_id", CStr(Currency.ID)),
                New Insert_Pair("foreign_currency_rate", CStr(CurrencyRate))
            }
        }

        Dim data_in As Data_In = New Data_In(XX.Parent_Connection.User, Operation_Type.Insert) With {
            .Insert_Data = insert_data
        }

        Dim data_out As Data_Out = Get_Data(data_in, XX.Parent_Connection.Server_Address)
        data_out.First_Number = newNumber
        Return data_out
    End Function

    Public Sub DeleteDocument(ID As Integer)
        ' Removes the row by ID only. An entry already in List stays there until the next reload.
        XX.RunQuery("delete from cash_register where id = " & CStr(ID), "", "")
    End Sub

End Class
