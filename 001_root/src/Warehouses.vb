''' <summary>
''' Keeps a list of Warehouse objects belonging to one Company and exposes it by zero-based index,
''' and Register ends by calling Read with Reload set to True.
''' </summary>
Public Class Warehouses
    Dim XX As Company
    Public List As List(Of Warehouse)
    Public Sub New(Company As Company)
        List = New List(Of Warehouse)
        XX = Company
    End Sub

    ''' <summary>
    ''' Zero-based position in List; an index outside 0 to Count - 1 throws
    ''' ArgumentOutOfRangeException.
    ''' </summary>
    Default Public Property Item(index As Integer) As Warehouse
        Get
            Return List.Item(index)
        End Get
        Set(ByVal value As Warehouse)
            ' Replaces an existing slot only, so assigning at index Count throws rather than
            ' appending.
            List(index) = value
        End Set
    End Property
    Public Sub Read(Reload As Boolean)

    End Sub


    Public Sub Register(Name As String, Address As String, Number As String, City As String, Country As String, Source As String, Target As String)

        Read(True)
    End Sub
End Class
