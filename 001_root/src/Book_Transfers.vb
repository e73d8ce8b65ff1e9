''' <summary>
''' Plain data for a book transfer and its line items: a Book_Transfer holds sender and receiver
''' IDs, dates and a Books list of Book_Transfer_Item. Its read-only properties derive display
''' values from that state. User_Name and Book_MK_Title read through the User and Book references,
''' so those must be set before the getters are read.
''' </summary>
Public Class Book_Transfer
    Public Property ID As Integer
    Public Property User_ID As Integer
    Public Property User As User

    Public ReadOnly Property User_Name As String
        Get
            Return User.Display_Name
        End Get
    End Property

    Public Property From_ID As Integer
    Public ReadOnly Property From_Name As String
        Get
            ' Only sender ID 0 has a fixed name; any other ID gives Nothing.
            Select Case From_ID
                Case 0
                    Return "МОН"
            End Select
            Return Nothing
        End Get
    End Property

    Public Property To_ID As Integer
    Public ReadOnly Property To_Name As String

    Public Property Sending_Date As Date

    Public Property Arival_Date As Date?
    Public Property Opened_For_Receive As Date?
    Public Property Books As New List(Of Book_Transfer_Item)

    Public ReadOnly Property Book_Count As Integer
        Get
            Return Books.Count
        End Get
    End Property

    Public Property Systime As Date
End Class
Public Class Book_Transfer_Item
    Public Property ID As Integer
    Public Property Request_ID As Integer
    Public Property Transfer_ID As Integer
    Public Property Book_ID As Integer
    Public Property Book As Book
    Public ReadOnly Property Book_MK_Title As String
        Get
            Return Book.Subject_MK_Title
        End Get
    End Property
    Public Property Quantity As Integer
    Public Property Quantity_Confirmed As Integer?
    ''' <summary>
    ''' Returns Object: the sent quantity minus the confirmed quantity, or DBNull.Value when they
    ''' are equal. If Quantity_Confirmed is unset, .Value throws, and the catch leaves it at 0. For
    ''' example, Quantity 5 with confirmed 3 gives 2, with confirmed Nothing gives 5, and with
    ''' confirmed 5 gives DBNull.Value.
    ''' </summary>
    ReadOnly Property Difference
        Get
            Dim Quantity As Integer
            Dim Quantity_Confirmed As Integer
            Try
                Quantity = Me.Quantity
            Catch ex As Exception
            End Try
            Try
                Quantity_Confirmed = Me.Quantity_Confirmed.Value
            Catch ex As Exception
            End Try
            Dim Delta = Quantity - Quantity_Confirmed
            If Delta <> 0 Then
                Return Delta
            Else
                Return DBNull.Value
            End If
        End Get
    End Property

    Public Property Opened As Date?
    Public Property Closed As Date?
    Public Property Notes_Sender As String
    Public Property Notes_Receiver As String

    Public Property Confirmed As Boolean?
End Class
