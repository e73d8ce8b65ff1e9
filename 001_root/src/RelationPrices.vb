''' <summary>
''' Keeps a list of RelationPrice rows and answers fare lookups by copying them into a DataTable
''' keyed on the ID string. GetPrice builds the key from two stop IDs and picks a fare column from
''' the ticket type and passenger group. It then searches the table for the key in both orders and
''' returns 0 when nothing matches.
''' </summary>
Public Class RelationPrices
    Public Property List As New List(Of RelationPrice)
    Public Function Datatable() As DataTable
        Dim result As New DataTable With {.TableName = "prices"}
        result.Columns.Add("id", GetType(String))
        result.Columns.Add("price", GetType(Decimal))
        result.Columns.Add("price_child", GetType(Decimal))
        result.Columns.Add("price_student", GetType(Decimal))
        result.Columns.Add("returning", GetType(Decimal))
        result.Columns.Add("returning_child", GetType(Decimal))
        result.Columns.Add("returning_student", GetType(Decimal))

        ' With id as the primary key, Rows.Add throws a ConstraintException if two prices share an
        ' ID, and Rows.Find can look rows up by it.
        result.PrimaryKey = New DataColumn() {result.Columns("id")}
        ' A Nothing list yields an empty table, so every lookup returns 0.
        If List IsNot Nothing Then
            For Each price In List
                result.Rows.Add(price.ID,
                                price.Price,
                                price.Price_Child,
                                price.Price_Student,
                                price.Returning,
                                price.Returning_Child,
                                price.Returning_Student)
            Next
        End If
        Return result
    End Function

    Public Function GetPrice(Id1 As Integer, ID2 As Integer, Pravci As Ticket_Type, Vozrast As PatnikVozrast) As Decimal
        ' Example: Id1 3 and ID2 7 give "3-7" and the fallback key "7-3", so one stored row serves
        ' both directions.
        Dim id_ As String = Id1 & "-" & ID2
        Dim reversed_id_ As String = ID2 & "-" & Id1
        If Vozrast = PatnikVozrast.Invalid Then Return 0
        ' Adult, child and student pick a column of one-way or return tickets. Any other ticket
        ' type has no price column, so it returns 0; Transporter.Get_Price sets no fare for it either.
        Dim PriceColumnName As String = ""
        Select Case Pravci
            Case Ticket_Type.EdenPravec
                Select Case Vozrast
                    Case PatnikVozrast.Vozrasen
                        PriceColumnName = "price"
                    Case PatnikVozrast.Dete
                        PriceColumnName = "price_child"
                    Case PatnikVozrast.Student
                        PriceColumnName = "price_student"
                End Select
            Case Ticket_Type.Povratna
                Select Case Vozrast
                    Case PatnikVozrast.Vozrasen
                        PriceColumnName = "returning"
                    Case PatnikVozrast.Dete
                        PriceColumnName = "returning_child"
                    Case PatnikVozrast.Student
                        PriceColumnName = "returning_student"
                End Select
            Case Else
                Return 0
        End Select

        ' The table is rebuilt from List on every call, so changes to List take effect on the next
        ' lookup.
        Dim dt = Datatable()
        Dim found = dt.Rows.Find(id_)
        If found IsNot Nothing Then Return CDec(found(PriceColumnName))
        found = dt.Rows.Find(reversed_id_)
        If found IsNot Nothing Then Return CDec(found(PriceColumnName))
        Return 0
    End Function
End Class
