''' <summary>
''' Links a managed object (Object_ID) to a common invoice item (Item_ID) with its own price, tax
''' and account. Item resolves the linked item through the connection's shared Common_Invoice_Items
''' catalogue, creating that catalogue if missing. Item_Name reads through Item.
''' </summary>
Public Class Common_Invoice_Items_Map
    Public Property Parent_Connection As User_Connection
    Sub New(Connection As User_Connection)
        Parent_Connection = Connection
    End Sub
    Public Property ID As Integer
    Public Property Item_ID As Integer
    Public Property Object_ID As Integer
    Public Property Name As String
    Public Property Price As Decimal?
    Public Property Tax As Decimal

    Public Property Account As String
    Dim _Item As Common_Invoice_Item
    Public ReadOnly Property Item As Common_Invoice_Item
        Get
            If Parent_Connection.Common_Invoice_Items Is Nothing Then
                Parent_Connection.Common_Invoice_Items = New Common_invoice_Items(Parent_Connection)
            End If
            ' Read(False) goes to the server only while the catalogue is not yet loaded, so
            ' repeated Item calls reuse the cached List.
            Parent_Connection.Common_Invoice_Items.Read(False)
            Try
                ' When Find returns Nothing, a placeholder named "deleted common item" is returned
                ' instead, so Item_Name never dereferences Nothing.
                Return If(Parent_Connection.Common_Invoice_Items.List.Find(Function(x) x.ID = Item_ID), New Common_Invoice_Item(Parent_Connection) With {.Name = "deleted common item"})
            Catch ex As Exception
                ' Any exception during the lookup yields the same placeholder.
                Return New Common_Invoice_Item(Parent_Connection) With {.Name = "deleted common item"}
            End Try

        End Get
    End Property

    Public ReadOnly Property Item_Name As String

        Get
            Return Item.Name
        End Get
    End Property
End Class
