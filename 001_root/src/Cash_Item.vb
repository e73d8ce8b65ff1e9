' Represents one cash register entry read from JSON, with lookups that resolve its client, user
' and currency through the Company in XX. Amounts are kept as Decimal but exposed as Object, so a
' zero can show as DBNull. The display properties catch any failure and return a marker glyph
' instead of throwing.
Imports Newtonsoft.Json

Public Class Cash_Item

    Public Property XX As Company
    Public Sub New(Company As Company)
        XX = Company
    End Sub

    Public Property ID As Integer
    Public Property UID As Integer
    Public Property Number As Integer
    Public Property [Date] As Date
    Public Property Client_ID As Integer
    Public ReadOnly Property Client As Client
        Get
            ' Creates the clients collection on first use. Read(False) then loads it only if it is
            ' still empty, and Find returns Nothing when no client matches Client_ID.
            If XX.Clients Is Nothing Then XX.Clients = New Clients(XX)
            XX.Clients.Read(False)
            _Client = XX.Clients.List.Find(Function(c) c.ID = Client_ID)
            Return _Client
        End Get
    End Property
    ''' <summary>
    ''' Overwritten on every read of Client, so it does not act as a cache.
    ''' </summary>
    Private _Client As Client
    Public ReadOnly Property Client_Name As String
        Get
            Try
                If Client.Is_Company Then
                    Return Client.Short_Name
                Else
                    Return Client.Person_Name & " " & Client.Person_Surname
                End If
            Catch ex As Exception
                ' Any failure, including a Nothing client, gives a lightning sign followed by
                ' U+FE0E, the variation selector that asks for text rather than emoji
                ' presentation.
                Return "⚡" & ChrW(&HFE0E)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' A zero amount reads as DBNull, not 0. The setter converts through CDec, e.g. 12.75 is stored
    ''' as 12.75.
    ''' </summary>
    Public Property Incoming As Object
        Get
            If _Incoming = 0 Then Return DBNull.Value
            Return _Incoming
        End Get
        Set(value As Object)
            _Incoming = CDec(value)
        End Set
    End Property
    Private _Incoming As Decimal
    Public Property Outgoing As Object
        Get
            ' Follows the same zero-to-DBNull rule as Incoming.
            If _Outgoing = 0 Then Return DBNull.Value
            Return _Outgoing
        End Get
        Set(value As Object)
            _Outgoing = CDec(value)
        End Set
    End Property
    Private _Outgoing As Decimal
    Public Property User_ID As Integer
    Public ReadOnly Property User As User
        Get
        End Get
    End Property
    Public ReadOnly Property User_Name As String
        Get
            Try
                Return User.Display_Name
            Catch ex As Exception
                ' Uses the same fallback glyph as Client_Name.
                Return "⚡" & ChrW(&HFE0E)
            End Try
        End Get
    End Property
    Public Property Source_Document_Number As Integer?
    Public Property Note As String
    <JsonConverter(GetType(BooleanJsonConverter))>
    Public Property Fiscal As Boolean
    Public Property Foreign_Currency_ID As Integer
    Public Property Foreign_Currency_Rate As Decimal
    Public Property PC_Name As String
    Public ReadOnly Property Currency As Currency
        Get
            If XX.Currencies Is Nothing Then XX.Currencies = New Currencies(XX)
            XX.Currencies.Read(False)

            Dim currency_ As Currency = XX.Currencies.List.Find(Function(x) x.ID = Foreign_Currency_ID)
            ' An unmatched Foreign_Currency_ID, such as 0 when no currency has ID 0, falls back to
            ' the shared home currency.
            If currency_ Is Nothing Then currency_ = Currencies.HomeCurrency
            Return currency_
        End Get
    End Property
    Public Property Systime As Date

End Class
