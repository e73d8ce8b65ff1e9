''' <summary>
''' Holds an in-memory catalogue of vehicle brands and their models. Brands wraps a list of Brand,
''' each Brand owns a Models collection that its constructor creates empty, and each Model records
''' the Brand_ID of its owner. The default Item properties index straight into the underlying lists,
''' so an index out of range throws just as List does. Brand_ID is a plain value that nothing checks
''' against the Brand holding the model, so whoever fills the lists must keep them consistent.
''' </summary>
Public Class Brands
    Private _list As New List(Of Brand)
    Default Public ReadOnly Property Item(index As Integer) As Brand
        Get
            Return _list(index)
        End Get
    End Property
    Public Property List As List(Of Brand)
        Get
            Return _list
        End Get
        Set(value As List(Of Brand))
            _list = value
        End Set
    End Property
End Class
Public Class Brand
    Private _ID As Integer
    Private _Name As String
    Private _Models As Models
    Public Property ID As Integer
        Get
            Return _ID
        End Get
        Set(value As Integer)
            _ID = value
        End Set
    End Property
    Public Property Name As String
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
        End Set
    End Property
    Public Property Models As Models
        Get
            Return _Models
        End Get
        Set(value As Models)
            _Models = value
        End Set
    End Property
    Public Sub New()
        Models = New Models
    End Sub
End Class

Public Class Models
    Public List As New List(Of Model)
    Default Public ReadOnly Property Item(index As Integer) As Model
        Get
            Return List(index)
        End Get
    End Property
End Class
Public Class Model
    Private _ID As Integer
    Private _Brand_ID As Integer
    Private _Name As String
    Public Property ID As Integer
        Get
            Return _ID
        End Get
        Set(value As Integer)
            _ID = value
        End Set
    End Property
    Public Property Brand_ID As Integer
        Get
            Return _Brand_ID
        End Get
        Set(value As Integer)
            _Brand_ID = value
        End Set
    End Property

    Public Property Name As String
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
        End Set
    End Property

End Class
