' Loads a company's warrants and their line items for a date range from the remote data service
' and links each item to its warrant and account. Read sends one document request, turns the
' returned JSON tables into Warrant and Warrant_Item objects, and groups items under warrants by
' UID. Delete_Warrant_Items_Item removes one item row from the table for a given year.
Imports Newtonsoft.Json

Public Class Warrants
    Public Property List As List(Of Warrant)
    Public Property Stavki As List(Of Warrant_Item)
    Dim XX As Company

    Public Sub New(Company As Company)
        List = New List(Of Warrant)
        Stavki = New List(Of Warrant_Item)
        XX = Company
    End Sub

    Public Sub Read(From_Date As Date, To_Date As Date)
        ' Table names get the company prefix. The dates lose their time part and their
        ' DateTimeKind so that only the calendar day is sent.
        Dim WH As New Document_Data_In With {
            .Database = XX.Database,
            .Base_Name = XX.Prefix & "warrants",
            .Items_Name = XX.Prefix & "warrant_items",
            .From_Date = Date.SpecifyKind(From_Date.Date, DateTimeKind.Unspecified),
            .To_Date = Date.SpecifyKind(To_Date.Date, DateTimeKind.Unspecified),
            .Date_Column = "warrant_date",
            .Year_Sufix = XX.Use_Warrant_Year_Suffix
        }

        Dim R = Get_Data(New Data_In(XX.Parent_Connection.User, Operation_Type.ReadDocuments) With {
                 .Documents_Data = New List(Of Document_Data_In) From {WH}
             }, XX.Parent_Connection.Server_Address)

        ' Read never clears List or Stavki, so calling it again appends to what is already loaded.
        If (R.Success) Then
            Dim Treh = R.Documents_Result.Base_Tables
            For Each T In Treh
                Dim Warrantis = JsonConvert.DeserializeObject(Of List(Of Warrant))(T.data.ToString)
                ' Sorting is done per returned table, so warrants are newest UID first within each
                ' table, not across all of them.
                Warrantis = Warrantis.OrderByDescending(Function(x) x.UID).ToList
                List.AddRange(Warrantis)
            Next

            Treh = R.Documents_Result.Items_Tables
            For Each T In Treh
                Dim Stavkis = JsonConvert.DeserializeObject(Of List(Of Warrant_Item))(T.data.ToString)
                Stavki.AddRange(Stavkis)
                ' This loop walks the whole accumulated Stavki list, so items from earlier tables
                ' are looked up again. Konto is Nothing when no plan entry matches Account_X.
                For Each Stavka In Stavki
                    If XX.Konten_Plan_Source = Konten_Plan_Source_Enum.Company Then
                        Stavka.Konto = XX.ParentAccountent.Accountant_Plan.List.Find(Function(x) x.Number = Stavka.Account_X)
                    Else
                        Stavka.Konto = XX.Accountant_Plan.List.Find(Function(x) x.Number = Stavka.Account_X)
                    End If

                Next
            Next

            For Each Warrant_X In List
                ' A Year of 0 falls back to the warrant date's year. For example, Year 0 and a
                ' date in 2023 give 2023.
                Warrant_X.Items = New Warrant_Items(XX, Warrant_X.UID, If(Warrant_X.Year > 0, Warrant_X.Year, Warrant_X.Warrant_Date.Year))
                Warrant_X.Items.List.AddRange(Stavki.FindAll(Function(x) x.UID = Warrant_X.UID))
            Next
        Else
            Throw New Exception("Error while reading warrants: " & R.Message)
        End If
    End Sub

    Public Sub Delete_Warrant_Items_Item(ID As Integer, From_Form As String, Optional Year As Integer = 0)
        If ID <= 0 Then
            Throw New Exception("Invalid warrant item id.")
        End If

        ' A Year of 0 or less means the current year's items table. For example, in 2024 with no
        ' year given, Warrant_Items_Table(2024) is used.
        If Year <= 0 Then
            Year = Date.Today.Year
        End If

        If Not XX.Delete_Row(New List(Of String) From {
            XX.Warrant_Items_Table(Year)
            }, ID, Nothing) Then
            Throw New Exception("Failed to delete warrant item from " & From_Form & ".")
        End If
    End Sub
End Class
