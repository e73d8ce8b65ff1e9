''' <summary>
''' Builds a per-client summary of documents in the constructor, producing one row per distinct
''' Client_ID with the count and Amount_Out sum for archived and non-archived documents kept apart.
''' After all documents are grouped, a Total row with ID 0 is appended, holding the sums over the
''' client rows. Each Rekapitular_Active_Archived_Item derives its totals and percentages from its
''' four stored values, so only those four are accumulated here.
''' </summary>
Public Class Rekapitular_Active_Archived

    Public Property List As New List(Of Rekapitular_Active_Archived_Item)

    Public Sub New(DocXs As DocumentXs)

        Dim Add As Boolean

        For Each Doc In DocXs.Items

            Add = False

            ' This is a linear search over the rows built so far. A new row is added only when no
            ' match is found, so client IDs stay unique. A document whose Archived is Nothing
            ' counts as active in both the count and the amount.
            For Each Item In List
                If Item.ID = Doc.Client_ID Then
                    Item.Active_Count += If(Not Doc.Archived.GetValueOrDefault(), 1, 0)
                    Item.Archived_Count += If(Doc.Archived, 1, 0)
                    Item.Active_Amount += If(Doc.Archived, 0, Doc.Amount_Out)
                    Item.Archived_Amount += If(Doc.Archived, Doc.Amount_Out, 0)
                    Add = True
                End If
            Next

            If Not Add Then
                Dim _Item As New Rekapitular_Active_Archived_Item With {
                    .ID = Doc.Client_ID,
                    .Name = If(Doc.Client IsNot Nothing,
                                Doc.Client.Display_Name,
                                "⚡︎"),
                    .Active_Count = If(Not Doc.Archived.GetValueOrDefault(), 1, 0),
                    .Archived_Count = If(Doc.Archived, 1, 0),
                    .Active_Amount = If(Doc.Archived, 0, Doc.Amount_Out),
                    .Archived_Amount = If(Doc.Archived, Doc.Amount_Out, 0)
                }
                List.Add(_Item)
            End If

        Next

        ' The sums are taken before this row is added, so the total does not count itself. A
        ' client whose ID is 0 would share that ID with this row.
        Dim All As New Rekapitular_Active_Archived_Item With {
            .ID = 0,
            .Name = "Total",
            .Active_Count = List.Sum(Function(x) x.Active_Count),
            .Archived_Count = List.Sum(Function(x) x.Archived_Count),
            .Active_Amount = List.Sum(Function(x) x.Active_Amount),
            .Archived_Amount = List.Sum(Function(x) x.Archived_Amount)
        }
        List.Add(All)

    End Sub

End Class

Public Class Rekapitular_Active_Archived_Item

    Public Property ID As Integer
    Public Property Name As String
    Public Property Active_Count As Integer
    Public Property Archived_Count As Integer

    Public ReadOnly Property Total_Count As Integer
        Get
            Return (Active_Count + Archived_Count)
        End Get
    End Property
    Public ReadOnly Property Archived_Percentage As Double
        Get
            If Total_Count > 0 Then
                ' Integer division with / yields a Double in VB, so 3 archived of 4 gives 75, not
                ' 0. An empty row returns 0 instead of dividing by zero.
                Return (Archived_Count / Total_Count) * 100
            Else
                Return 0
            End If
        End Get
    End Property
    Public ReadOnly Property Active_Percentage As Double
        Get
            If Total_Count > 0 Then
                Return (Active_Count / Total_Count) * 100
            Else
                Return 0
            End If
        End Get
    End Property

    'Oblik/Obracun 

    Public Property Active_Amount As Decimal
    Public Property Archived_Amount As Decimal

    Public ReadOnly Property Total_Amount As Decimal
        Get
            Return Active_Amount + Archived_Amount
        End Get
    End Property

End Class
