' Census holds a census header, and Census_Items loads and summarises that census's line items.
' Census_Items is built around a Census and reads its XX and Until_Date, so Assign_Company must
' run before Reload. Reload pulls items from a per-year table as JSON and fills display fields
' from the company's reloaded articles. Rekapitular groups whatever List currently holds by
' Tax_Out, so it shows data only after Reload.
Imports Newtonsoft.Json

Public Class Census

    Public Property XX As Company
    Public Property ID As Integer
    Public Property Until_Date As Date
    Public Property Items As Census_Items

    Sub Assign_Company(Company As Company)
        XX = Company
    End Sub

End Class

Public Class Census_Items

    Public Property CC As Census
    Public pref As String

    Sub New(Census As Census, Prefix As String)
        CC = Census
        pref = Prefix
    End Sub

    Public Property List As New List(Of Census_Item)

    Public Sub Reload()
        List.Clear()
        ' The table name is pref, then "census_items_", then the year of Until_Date, so each
        ' year's items sit in their own table; rows are filtered to census_id equal to this
        ' census's ID.
        Dim response As String = CC.XX.Parent_Connection.Get_Records($"{pref}census_items_{CC.Until_Date.Year}", ("census_id = " & CC.ID), "", "")
        List = JsonConvert.DeserializeObject(Of List(Of Census_Item))(response)
        ' A JSON "null" response deserialises to Nothing, so an empty list is kept for the loop
        ' and Rekapitular.
        If List Is Nothing Then List = New List(Of Census_Item)

        If CC.XX.Articles Is Nothing Then CC.XX.Articles = New Articles(CC.XX)
        ' Articles is created on first use and reloaded on every call so that the lookups below
        ' see current article data.
        CC.XX.Articles.Reload(False)

        For Each item In List
            Dim item_article = CC.XX.Articles.List.Find(Function(x) x.ID = item.Article_ID)
            If item_article IsNot Nothing Then
                ' Each field is copied inside its own Try, so a failure in one, such as reading
                ' Code.Value throwing, leaves the other copied fields in place. Items with no
                ' matching article keep only what came from the JSON.
                Try : item.Name = item_article.Name : Catch ex As Exception : End Try
                Try : item.Code = CStr(item_article.Code.Value) : Catch ex As Exception : End Try
                Try : item.Barcode = item_article.Barcode : Catch ex As Exception : End Try
                Try : item.Unit = item_article.Unit : Catch ex As Exception : End Try
            End If
        Next

    End Sub

    Public ReadOnly Property Rekapitular As List(Of Census_Rekapitular_Item)
        Get
            Dim table = New List(Of Census_Rekapitular_Item)

            ' Produces one row per distinct Tax_Out, holding that group's item count and its sums
            ' of Total_Out and Total_In.
            Dim grouped = From i In List
                          Group By i.Tax_Out Into Group
                          Select Tax_Out, Count = Group.Count, Sum = Group.Sum(Function(x) x.Total_Out), SumIn = Group.Sum(Function(x) x.Total_In)

            For Each item In grouped
                Dim prc As New Integer
                Try
                    prc = Convert.ToInt32(item.Tax_Out.Value)
                Catch ex As Exception
                    ' When the conversion throws, the group is reported under rate 0 and can
                    ' appear beside a genuine rate-0 row.
                    prc = 0
                End Try
                table.Add(New Census_Rekapitular_Item With {.Stapka = prc, .Brojnost = item.Count, .Iznos = item.Sum, .Nabavna = item.SumIn})
            Next

            Return table
        End Get
    End Property

End Class
