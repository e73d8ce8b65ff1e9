''' <summary>
''' Holds one managed object's name and address tied to a connection. The connection constructor
''' creates its Residents and makes sure the connection's shared Common_Invoice_Items catalogue
''' exists before any map looks items up.
''' </summary>
Public Class Managed_Object
    Public Parent_Connection As User_Connection
    Public Residents As Residents
    Public Common_Invoice_Items_Maps As Common_Invoice_Items_Maps
    Public Property Payments_Count
    Public Property Payments_Amount
    ''' <summary>
    ''' Leaves Parent_Connection and Residents as Nothing; Managed_Objects.Read sets
    ''' Parent_Connection after deserializing.
    ''' </summary>
    Sub New()

    End Sub
    Sub New(Connection As User_Connection)
        Parent_Connection = Connection
        Residents = New Residents(Parent_Connection, Me)
        If Parent_Connection.Common_Invoice_Items Is Nothing Then Parent_Connection.Common_Invoice_Items = New Common_invoice_Items(Parent_Connection)
    End Sub
    Public Property ID As Integer
    Public Property Name As String
    Public Property Address As String
    Public Property Number As String
    Public Property City As String
    Public Property Country As String
End Class
