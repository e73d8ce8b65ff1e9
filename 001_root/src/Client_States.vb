''' <summary>
''' Loads a client's state rows through a Get_Client_States request and sorts each returned table's
''' rows by table name. Cash register and item rows go into History_Items, and sale and returning
''' headers go into Sale_Documents and Returning_Documents. Item rows get their article name from
''' the company's Articles list, which is created if it is missing and reloaded before sorting. Each
''' header's Incoming and Outgoing are then summed from History_Items rows that share its UID.
''' Nothing is filled until Read is called on an instance built with a client.
''' </summary>
Public Class Client_States

    ''' <summary>
    ''' Set only by the constructor; its ID and parent company supply the database, prefix and user
    ''' for the request.
    ''' </summary>
    Dim cl As Client

    ''' <summary>
    ''' Nothing until the first Read, and a new instance after each Read, so a reference held from
    ''' before a Read keeps the old rows.
    ''' </summary>
    Public History_Items As List(Of History_Item)

    ''' <summary>
    ''' Read clears and refills these read-only lists in place, so references held across a Read see
    ''' the new contents.
    ''' </summary>
    Public ReadOnly Sale_Documents As New List(Of History_Item)
    Public ReadOnly Returning_Documents As New List(Of History_Item)

    Sub Read()


        ' History_Items is recreated here. The two document lists are cleared before reading.
        History_Items = New List(Of History_Item)
        Sale_Documents.Clear()
        Returning_Documents.Clear()

        Dim struct As New Get_Client_States_Data_In With {.Database = cl.Parent_Company.Parent_Connection.Database, .ID = cl.ID, .Prefix = cl.Parent_Company.Prefix}
        Dim DO1 = Get_Data(New Data_In(cl.Parent_Company.Parent_Connection.User, Operation_Type.Get_Client_States) With {.Get_Client_States = struct}, "")

        ' On failure all three lists stay empty.
        If DO1.Success Then

            If cl.Parent_Company.Articles Is Nothing Then
                cl.Parent_Company.Articles = New Articles(cl.Parent_Company)
            End If
            cl.Parent_Company.Articles.Reload(False)
            For Each item In DO1.States_Result
                ' Matching ignores case, and the first test that matches wins: "cash register"
                ' must be the whole name, while the others match substrings, so
                ' "Company_Sale_Items" becomes "sale items". A table that matches none gets "" and
                ' the branches below add none of its rows.
                Dim Type As String = ""
                If item.Table.ToLower = "cash register" Then
                    Type = "cash register"
                ElseIf item.Table.ToLower.Contains("sale_items") Then
                    Type = "sale items"
                ElseIf item.Table.ToLower.Contains("sales") Then
                    Type = "sales"
                ElseIf item.Table.ToLower.Contains("returning_items") Then
                    Type = "returning items"
                ElseIf item.Table.ToLower.Contains("returnings") Then
                    Type = "returnings"

                End If

                For Each h_item In item.Data
                    h_item.Type = Type
                    h_item.Source_Table = item.Table
                    If Type = "cash register" Then
                        History_Items.Add(h_item)
                    ElseIf Type = "sale items" OrElse Type = "returning items" Then

                        Try
                            ' Find returns Nothing when no article has this ID, so .Name throws
                            ' and the catch stores a marker instead.
                            h_item.Article_Name = cl.Parent_Company.Articles.List.Find(Function(x) x.ID = h_item.Article_ID).Name
                        Catch ex As Exception
                            h_item.Article_Name = "⚡︎"
                        End Try
                        History_Items.Add(h_item)
                    ElseIf Type = "sales" Then
                        ' Headers are kept out of History_Items, so they never count toward their
                        ' own totals.
                        Sale_Documents.Add(h_item)


                    ElseIf Type = "returnings" Then
                        Returning_Documents.Add(h_item)

                    End If

                Next
            Next

            ' Totals are computed only after every table is sorted, and sum all History_Items rows
            ' sharing the document's UID. Each row is summed as a Decimal, so 10.4 and 10.4 give
            ' 20.8.
            For Each h_item In Sale_Documents
                ' Any History_Items row with the same UID counts, including cash register rows.
                ' For example, item rows with Incoming 5 and 3 give 8, and a document with no
                ' matching rows gets 0.
                h_item.Incoming = History_Items.FindAll(Function(x) x.UID = h_item.UID).Sum(Function(x) CDec(x.Incoming))
                h_item.Outgoing = History_Items.FindAll(Function(x) x.UID = h_item.UID).Sum(Function(x) CDec(x.Outgoing))
            Next

            For Each h_item In Returning_Documents
                h_item.Incoming = History_Items.FindAll(Function(x) x.UID = h_item.UID).Sum(Function(x) CDec(x.Incoming))
                h_item.Outgoing = History_Items.FindAll(Function(x) x.UID = h_item.UID).Sum(Function(x) CDec(x.Outgoing))
            Next
        End If


    End Sub

    ''' <summary>
    ''' Stores the client only and does not read any data.
    ''' </summary>
    Sub New(Client As Client)
        cl = Client
    End Sub

End Class
