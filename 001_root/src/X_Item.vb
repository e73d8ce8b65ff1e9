''' <summary>
''' Holds one item's data (a linked Article, a note, a quantity, paired in and out tax types and
''' prices, and three Boolean flags) as plain read/write properties that store and return values
''' without validation or derived calculation, so any totals or tax math happen in the caller.
''' </summary>
Public Class X_Item
    Private _ID As Integer
    ''' <summary>
    ''' Starts as Nothing until assigned, so code reading Article must handle a missing reference.
    ''' </summary>
    Private _Article As Article
    Private _Note As String
    ''' <summary>
    ''' Defaults to 0, and the setter accepts any Decimal, including zero or negative values.
    ''' </summary>
    Private _Quantity As Decimal
    ''' <summary>
    ''' The in and out tax types and prices are independent fields, and setting one side never
    ''' changes the other.
    ''' </summary>
    Private _Tax_In_Type As TaxType
    Private _Tax_Out_Type As TaxType
    Private _Price_In As Decimal
    Private _Price_Out As Decimal
    ''' <summary>
    ''' The three flags default to False and are not mutually exclusive; nothing here stops several
    ''' being True at once.
    ''' </summary>
    Private _Is_Service As Boolean
    Private _Is_Repro As Boolean
    Private _Is_Home_Made As Boolean

    Public Property ID As Integer
        Get
            Return _ID
        End Get
        Set(value As Integer)
            ' Any integer is stored as given, including 0 or a value already used by another item.
            _ID = value
        End Set
    End Property

    Public Property Article As Article
        Get
            Return _Article
        End Get
        Set(value As Article)
            _Article = value
        End Set
    End Property

    Public Property Note As String
        Get
            Return _Note
        End Get
        Set(value As String)
            _Note = value
        End Set
    End Property

    Public Property Quantity As Decimal
        Get
            Return _Quantity
        End Get
        Set(value As Decimal)
            _Quantity = value
        End Set
    End Property

    Public Property Tax_In_Type As TaxType
        Get
            Return _Tax_In_Type
        End Get
        Set(value As TaxType)
            _Tax_In_Type = value
        End Set
    End Property

    Public Property Tax_Out_Type As TaxType
        Get
            Return _Tax_Out_Type
        End Get
        Set(value As TaxType)
            _Tax_Out_Type = value
        End Set
    End Property

    Public Property Price_In As Decimal
        Get
            Return _Price_In
        End Get
        Set(value As Decimal)
            _Price_In = value
        End Set
    End Property

    Public Property Price_Out As Decimal
        Get
            Return _Price_Out
        End Get
        Set(value As Decimal)
            _Price_Out = value
        End Set
    End Property

    Public Property Is_Service As Boolean
        Get
            Return _Is_Service
        End Get
        Set(value As Boolean)
            _Is_Service = value
        End Set
    End Property

    Public Property Is_Repro As Boolean
        Get
            Return _Is_Repro
        End Get
        Set(value As Boolean)
            _Is_Repro = value
        End Set
    End Property

    Public Property Is_Home_Made As Boolean
        Get
            Return _Is_Home_Made
        End Get
        Set(value As Boolean)
            _Is_Home_Made = value
        End Set
    End Property
End Class
