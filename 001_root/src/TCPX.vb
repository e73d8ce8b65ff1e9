' Logs a waiter in against the MySQL waiters table and, when exactly one row matches, loads a
' snapshot of article groups, articles, table areas and tables into one CompanyX exposed as CX.
' The other classes hold that snapshot and bill data. TempNotes and TableComments keep notes and
' table comments in local XML files, re-reading the file at the start of every method and
' rewriting it after each change.
Imports MySql.Data.MySqlClient

Public Class TCPX

    Private XX As Company
    Public CX As CompanyX
    Public Sub New(Company As Company, UserName As String, Password As String)
        XX = Company

        ' The password is hashed by MySQL's SHA2 at 256 bits and compared with the stored passw
        ' column; a Nothing user name or password is sent as an empty string.
        Dim S As DataTable = XX.GetRecords("select * from waiters where user = '" & MySqlHelper.EscapeString(If(UserName, "")) & "' and passw = sha2('" & MySqlHelper.EscapeString(If(Password, "")) & "', 256)")

        ' Zero or several matching rows load nothing and leave CX as Nothing, so callers must
        ' check CX before use.
        If S.Rows.Count = 1 Then


            ' Row values reach the properties by implicit conversion, so a NULL name, surname or
            ' id makes the constructor throw a cast error.
            Dim W As New WaiterX With {
                .Name = S.Rows(0)("name"),
                .Surname = S.Rows(0)("surname"),
                .ID = S.Rows(0)("id")
            }
            CX = New CompanyX With {
                .ConnectedWaiter = W
            }

            ' Groups and articles are loaded outside any Try, so a query or conversion error here
            ' escapes the constructor.
            CX.ArticlesGroups = New List(Of ArticlesGroupX)
            Dim AGS As DataTable = XX.GetRecords("select * from articles_groups")
            ' Setting the key throws if two groups share an id.
            AGS.PrimaryKey = {AGS.Columns("id")}
            For Each G As DataRow In AGS.Rows
                CX.ArticlesGroups.Add(
                    New ArticlesGroupX With {
                        .ID = G("id"),
                        .Name = G("name")
                    }
                )
            Next

            CX.Articles = New List(Of ArticleX)
            ' CX.Articles keeps the name order of this query; groupid links each article to an
            ' ArticlesGroupX.ID.
            Dim AS1 As DataTable = XX.GetRecords("select * from articles order by name")
            For Each A As DataRow In AS1.Rows
                CX.Articles.Add(
                    New ArticleX With {
                        .ID = A("id"),
                        .Name = A("name"),
                        .groupid = A("group_id"),
                        .PriceOut = A("price_out"),
                        .TaxOut = A("tax_out")
                    }
                )
            Next

            CX.Tableareas = New List(Of TablesArea)
            ' Errors are swallowed here, so after a failure CX.Tableareas holds whatever rows were
            ' added before it, possibly none.
            Try
                Dim TAS As DataTable = XX.GetRecords("select * from table_areas")
                For Each TA As DataRow In TAS.Rows
                    CX.Tableareas.Add(
                        New TablesArea With {
                            .ID = TA("id"),
                            .Name = TA("name")
                        }
                    )
                Next
            Catch ex As Exception

            End Try

            CX.Tables = New List(Of TableX)
            Try
                Dim TS As DataTable = XX.GetRecords("select * from tables")
                For Each TA As DataRow In TS.Rows
                    ' area_ID matches TablesArea.ID; a failure mid-loop keeps the tables read so
                    ' far.
                    CX.Tables.Add(
                        New TableX With {
                            .area_ID = TA("area_ID"),
                            .Number = TA("number"),
                            .LocationX = TA("location_x"),
                            .LocationY = TA("location_y"),
                            .DimensionX = TA("dimension_x"),
                            .DimensionY = TA("dimension_y")
                        }
                    )
                Next
            Catch ex As Exception

            End Try

        End If
    End Sub

End Class
Public Class CompanyX

    Public Property ShortName As String
    Public Property ConnectedWaiter As WaiterX
    Public Property Articles As List(Of ArticleX)
    Public Property ArticlesGroups As List(Of ArticlesGroupX)
    Public Property Tableareas As List(Of TablesArea)
    Public Property Tables As List(Of TableX)

End Class

Public Class WaiterX

    Public Property ID As Integer
    Public Property Name As String
    Public Property Surname As String

End Class

Public Class ArticleX

    Public Property ID As Integer
    Public Property Name As String
    Public Property PriceOut As Decimal
    Public Property TaxOut As Decimal
    Public Property groupid As Integer
    ''' <summary>
    ''' Quantity and Note are not set when articles are loaded, so they start at 0 and Nothing.
    ''' </summary>
    Public Property Quantity As Decimal
    Public Property Note As String

End Class

Public Class ArticlesGroupX

    Public Property ID As Integer
    Public Property Name As String

End Class

Public Class TablesArea
    Public Property ID As Integer
    Public Property Name As String
End Class

Public Class TableX
    Public Property area_ID As Integer
    Public Property Number As Integer
    Public Property LocationX As Integer
    Public Property LocationY As Integer
    Public Property DimensionX As Integer
    Public Property DimensionY As Integer
End Class

Public Class CoffeeBill
    Public Property Table_Number As Integer
    Public Property Articles As List(Of ArticleX)
    Public Property Thermal As Boolean
    Public Property Fiscal As Boolean
    Public Property waiterid As Integer
    ''' <summary>
    ''' Returns waiterid, so both names give the same value.
    ''' </summary>
    Public ReadOnly Property waiter_id As Integer
        Get
            Return waiterid
        End Get
    End Property
    Public Property TableName As String
    Public Property BillNUmber As Integer
End Class

Public Class TempNotes

    ''' <summary>
    ''' uid is the primary key, so each uid holds at most one note.
    ''' </summary>
    Dim dt As New DataTable With {.TableName = "temp_notes"}
    Public Sub New()
        dt.Columns.Add("uid", GetType(Integer))
        dt.Columns.Add("note", GetType(String))

        dt.PrimaryKey = {dt.Columns("uid")}
    End Sub

    Public Sub AddNote(UID As Integer, Note As String)
        Try
            ' A missing or unreadable file is ignored and dt keeps its current rows; the relative
            ' path resolves against the process working directory.
            dt.ReadXml("temp notes.xml")
        Catch ex As Exception

        End Try

        ' Adding a uid already present breaks the primary key and throws outside any Try, so the
        ' file is not rewritten.
        dt.Rows.Add(UID, Note)

        Try
            dt.WriteXml("temp notes.xml")
        Catch ex As Exception

        End Try
    End Sub
    Public Function GetNotes(UID As Integer) As List(Of TempItem)

        Dim L As New List(Of TempItem)

        Try
            dt.ReadXml("temp notes.xml")
        Catch ex As Exception

        End Try

        For Each R As DataRow In dt.Rows
            ' Because uid is the key, the returned list has zero or one item.
            If CInt(R("uid")) <> UID Then Continue For
            Dim T As New TempItem With {
                .UID = R("uid"),
                .Content = R("note")
            }
            L.Add(T)
        Next

        Return L

    End Function
    Public Sub RemoveNote(UID As Integer)

        Try
            dt.ReadXml("temp notes.xml")
        Catch ex As Exception

        End Try

        Try
            ' For an absent uid Find returns Nothing and the resulting exception is swallowed;
            ' AcceptChanges removes a deleted row from dt.Rows before the write.
            dt.Rows.Find(UID).Delete()
            dt.AcceptChanges()
        Catch ex As Exception

        End Try

        Try
            dt.WriteXml("temp notes.xml")
        Catch ex As Exception

        End Try

    End Sub

End Class

Public Class TempItem


    Public Property UID As Integer
    Public Property Content As String


End Class

Public Class TableComments
    Dim dt As New DataTable With {.TableName = "table_comments"}
    Public Sub New()
        dt.Columns.Add("number", GetType(Integer))
        dt.Columns.Add("comment", GetType(String))

        dt.PrimaryKey = {dt.Columns("number")}
    End Sub

    Public Sub ChangeComment(Number As Integer, Comment As String)
        Try
            dt.ReadXml("table comments.xml")
        Catch ex As Exception

        End Try

        ' For example, with rows 3 and 5 stored, ChangeComment(5, "x") overwrites row 5's comment,
        ' while ChangeComment(7, "x") matches nothing and appends row 7.
        Dim found As Boolean = False
        For Each R As DataRow In dt.Rows
            If CInt(R("number")) = Number Then
                R("comment") = Comment
                found = True
            End If
        Next
        If Not found Then
            dt.Rows.Add(Number, Comment)
        End If


        Try
            dt.WriteXml("table comments.xml")
        Catch ex As Exception

        End Try

    End Sub
    Public Function GetComments() As List(Of TableComment)

        Dim L As New List(Of TableComment)

        Try
            dt.ReadXml("table comments.xml")
        Catch ex As Exception

        End Try

        For Each R As DataRow In dt.Rows
            Dim T As New TableComment With {
                .Number = R("number"),
                .Comment = R("comment")
            }
            L.Add(T)
        Next

        Return L

    End Function

End Class

Public Class TableComment
    Public Property Number As Integer
    Public Property Comment As String
End Class
