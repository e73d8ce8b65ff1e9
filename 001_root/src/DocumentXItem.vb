' One line of a document: the article it refers to, quantities, incoming and outgoing prices with
' tax rates, lot data, currency and payment fields. Read-only properties compute totals, tax-free
' base prices, tax portions and profit from those fields each time they are read, mostly through
' BaseFromTotal. The owning company comes from the parent document's connection or is passed in
' directly, and Article uses it to find and cache the matching article. UpdateVariations writes to
' a table the caller names through the company's RunQuery, then updates the in-memory value.
Imports System.ComponentModel
Imports Newtonsoft.Json
Imports MySql.Data.MySqlClient

Public Class DocumentXItem

    Property Parent_Document As DocumentX
    ''' <summary>
    ''' Set by the constructor or filled in later by the Article getter from the parent document.
    ''' Bank_Name and UpdateVariations use it without a null check.
    ''' </summary>
    Property Parent_Company As Company

    Sub New()
        MyBase.New()
        Me.Currency = Currencies.HomeCurrency
    End Sub
    ''' <summary>
    ''' At least one of Parent_Document and Company is required. The document wins when both are
    ''' given, and the company is then read through Parent_Documents.Parent_Connection.Company. If
    ''' both are Nothing it throws.
    ''' </summary>
    Sub New(Parent_Document As DocumentX, Optional Company As Company = Nothing)
        MyBase.New()
        Me.Currency = Currencies.HomeCurrency
        If Parent_Document IsNot Nothing Then
            Me.Parent_Document = Parent_Document
            Parent_Company = Parent_Document.Parent_Documents.Parent_Connection.Company
        Else
            If Company IsNot Nothing Then
                Parent_Company = Company
            Else
                Throw New Exception("Parent document and Parent company both are nothing")
            End If
        End If
    End Sub

    Property IsForeignInput As Boolean

    Property ID As Integer
    Property UID As Integer?
    Property Number As Integer
    ''' <summary>
    ''' New Integer is 0, so Temp starts with a value of zero rather than as an empty Nullable.
    ''' </summary>
    Property Temp As Integer? = New Integer
    Property Article_ID As Integer?
    ''' <summary>
    ''' Lazy lookup: if the company's article list is empty, it is reloaded once, then searched by
    ''' Article_ID. A miss leaves _Article Nothing, so the next read searches again. Any exception
    ''' makes the getter return Nothing.
    ''' </summary>
    ReadOnly Property Article As Article
        Get

            Try
                If _Article Is Nothing Then
                    If Parent_Company Is Nothing Then
                        If Parent_Document IsNot Nothing Then
                            Parent_Company = Parent_Document.Parent_Documents.Parent_Connection.Company
                        End If
                    End If
                    If Parent_Company IsNot Nothing Then
                        If Parent_Company.Articles Is Nothing Then Parent_Company.Articles = New Articles(Parent_Company)
                        If Parent_Company.Articles.List.Count = 0 Then Parent_Company.Articles.Reload(False)
                        _Article = Parent_Company.Articles.List.Find(Function(x) x.ID = Article_ID)
                    End If
                End If
                Return _Article
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Cache for Article, filled only after a successful match.
    ''' </summary>
    Private _Article As Article
    ''' <summary>
    ''' When Article is Nothing, the member access throws and the "⚡︎" marker is returned instead of
    ''' a name.
    ''' </summary>
    ReadOnly Property Name As String
        Get
            Try
                Return Article.Name
            Catch ex As Exception
                Return "⚡︎"
            End Try
        End Get
    End Property
    ReadOnly Property Common_Name As String
        Get
        End Get
    End Property
    Private _Common_Item As Common_Invoice_Item
    Property Fiscal_Name As String
    Property Code As Integer
    ReadOnly Property Supplier_Code As String
        Get
        End Get
    End Property
    Property Unit As String
    Property Barcode As String
    <JsonConverter(GetType(BooleanJsonConverter))>
    ReadOnly Property Is_Service As Boolean
        Get
            ' With no resolvable article the item counts as not a service.
            If Article Is Nothing Then Return False
        End Get
    End Property
    <JsonConverter(GetType(BooleanJsonConverter))>
    Property Is_Repro As Boolean
    <JsonConverter(GetType(BooleanJsonConverter))>
    Property Is_Home_Made As Boolean

    Property Document_Number As String
    Property [Date] As Date
    Property Document_Date As Date
    Property Source_DocumentID As Integer
    Property Source_Document_Number As Integer
    Property Source_Document_Date As Date
    Property Source_Document_ItemID As Integer

    Property By_Invoice As Integer?
    Property Client_ID As Integer?
    Property Client As Client
    Property User_ID As Integer?
    Property Waiter_ID As Integer?
    Property Created_By As Staff_Unit

    Property Quantity As Decimal
    Property Price As Decimal
    ''' <summary>
    ''' Example: Price 2.5 and Quantity 4 give 10.
    ''' </summary>
    ReadOnly Property Price_Total As Decimal
        Get
            Return Price * Quantity
        End Get
    End Property
    ''' <summary>
    ''' Adds to the current quantity; a negative argument lowers it.
    ''' </summary>
    Sub AddQuantity(Quantity As Decimal)
        Me.Quantity += Quantity
    End Sub
    ''' <summary>
    ''' Additionally is untyped, so CDec converts it; Nothing converts to 0.
    ''' </summary>
    ReadOnly Property Additionally_Total As Decimal
        Get
            Return CDec(Additionally) * Quantity
        End Get
    End Property
    ''' <summary>
    ''' Example: PriceInForeign 10, Additionally 2, CurrencyRate 1.5 give (10 + 2) × 1.5 = 18.
    ''' CurrencyRate is 0 until set, so the result is 0 until then.
    ''' </summary>
    ReadOnly Property PriceInHomeCurrency As Decimal
        Get
            Return (PriceInForeign + CDec(Additionally)) * Me.CurrencyRate
        End Get
    End Property
    Property Participation As Decimal
    ''' <summary>
    ''' Foreign input and a missing Price_In both give 0. A missing Tax_In returns Price_In
    ''' unchanged. Otherwise the tax is removed through BaseFromTotal.
    ''' </summary>
    ReadOnly Property PriceInBase As Decimal
        Get
            If IsForeignInput Then Return 0D
            If Not Price_In.HasValue Then Return 0D
            If Not Tax_In.HasValue Then Return Price_In.Value
            Return BaseFromTotal(Price_In.Value, Tax_In.Value, -1)
        End Get
    End Property

    Property Tax_Percent As Decimal?
    Property Tax_Out As Decimal?
    Property DateCreated As Date
    Property TimePrepared As Date
    Property Systime As Date
    Property Note As String = ""
    <JsonConverter(GetType(BooleanJsonConverter))>
    Property Lot_Enabled As Boolean?
    Property Lot_Code As String
    Property Lot_Code_Override As String
    Property Lot_Expiry_Date As Date?
    Property Preferred_Lot_ID As Integer?
    Property Preferred_Lot_Code As String
    <JsonConverter(GetType(BooleanJsonConverter))>
    Property Lot_Override_Used As Boolean?
    Property Lot_Allocation_JSON As String
    Property Tarif As String
    Property Account As String
    ReadOnly Property AsDatarow As DataRow
        Get

        End Get
    End Property
    Property Tax_In As Decimal?
    Property Price_In As Decimal?
    Property PriceInWithCosts As Decimal
    Property PriceInForeign As Decimal

    ''' <summary>
    ''' Same calculation as PriceInBase but without the IsForeignInput check.
    ''' </summary>
    ReadOnly Property Price_In_Base As Decimal
        Get
            If Not Price_In.HasValue Then Return 0D
            If Not Tax_In.HasValue Then Return Price_In.Value

            Return BaseFromTotal(Price_In.Value, Tax_In.Value, -1)
        End Get
    End Property
    ''' <summary>
    ''' Gives 0 when Price_In is missing, because Price_In_Base is 0 then.
    ''' </summary>
    ReadOnly Property Amount_In_Base As Decimal
        Get
            Return Quantity * Price_In_Base
        End Get
    End Property
    ReadOnly Property Amount_In As Decimal
        Get
            Return If(Price_In Is Nothing, 0D, Quantity * Price_In)

        End Get
    End Property

    ''' <summary>
    ''' Tax contained in one unit's Price_In: the price minus its base from BaseFromTotal. It is 0
    ''' unless both Price_In and Tax_In are set.
    ''' </summary>
    ReadOnly Property Tax_In_Value As Decimal
        Get
            If Tax_In Is Nothing OrElse Price_In Is Nothing Then Return 0
            Dim basePrice As Decimal = BaseFromTotal(Price_In, Tax_In, -1)
            Return Price_In - basePrice
        End Get
    End Property
    ReadOnly Property Tax_In_Amount As Decimal
        Get
            Return Quantity * Tax_In_Value

        End Get
    End Property

    Property Price_In_Foreign
    ''' <summary>
    ''' A missing Tax_Out is treated as a 0 tax rate; a missing Price_Out gives 0.
    ''' </summary>
    ReadOnly Property Price_Out_Base As Decimal
        Get
            Dim Tax As Decimal = 0D
            If Tax_Out IsNot Nothing Then Tax = Tax_Out
            If Not Price_Out.HasValue Then Return 0D
            Return BaseFromTotal(Price_Out.Value, Tax, -1)

        End Get
    End Property
    Property Price_Base As Decimal?
    ''' <summary>
    ''' Percentage by which Price_Out is below Price_Base. Example: base 200 and out 150 give (1 −
    ''' 0.75) × 100 = 25. Setting 25 gives back 200 × 0.75 = 150. The getter returns 0 for a missing
    ''' or zero base. The setter yields a Nothing Price_Out when Price_Base is Nothing, and a
    ''' negative value raises the price above the base.
    ''' </summary>
    Property Discount As Decimal
        Get
            If Price_Base Is Nothing OrElse Price_Base = 0 Then Return 0D
            Return (1 - (Price_Out / Price_Base)) * 100D
        End Get
        Set(value As Decimal)
            Price_Out = Price_Base * (1 - (value / 100D))
        End Set
    End Property
    Property Price_Out As Decimal?
    Property PriceOut_Actual As Decimal
    ''' <summary>
    ''' Example: Quantity 3, Price_Out 12, Price_In 9 give 9. Any exception during the calculation
    ''' returns 0.
    ''' </summary>
    ReadOnly Property Profit As Decimal
        Get
            Try
                Return Quantity * (Price_Out - Price_In)
            Catch
                Return 0D
            End Try
        End Get
    End Property
    Property Additionally

    Property Price_In_Home_Currency
    Property Expenses_1 As Decimal

    Property Price_In_With_Costs

    Sub Delete()
    End Sub
    ''' <summary>
    ''' Both constructors set this to Currencies.HomeCurrency.
    ''' </summary>
    Property Currency As Currency
    Property CurrencyRate As Decimal
    Property CustomsRate As Decimal
    Property LastReceived As Date
    Property LastSold As Date

    Public Function PriceWithExpences() As Decimal

        Return Nothing

    End Function
    Function TaxInAmountSingle() As Decimal
        ' Tax_In must have a value, or .Value throws. Example: PriceInBase 100 and Tax_In 20 give
        ' 20.
        Return Decimal.Divide(PriceInBase * Tax_In.Value, 100D)
    End Function
    Function Margin() As Decimal
        Return Nothing
    End Function
    Property PriceInWithCustomsAndExciseTax As Decimal
    Property Expenses1 As Decimal
    Property Expenses2 As Decimal
    Property Customs
    Property Excise_Tax
    Property Price_In_With_Customs_And_Excise_Tax
    Property Expenses_2 As Decimal
    ''' <summary>
    ''' Like Tax_In_Value, this returns 0 when either Price_In or Tax_In is missing.
    ''' </summary>
    ReadOnly Property Tax_In_Amount_Single As Decimal
        Get
            If Tax_In Is Nothing OrElse Price_In Is Nothing Then Return 0
            Dim basePrice As Decimal = BaseFromTotal(Price_In, Tax_In, -1)
            Return Price_In - basePrice
        End Get
    End Property
    Property PriceOut_AtSalePoint As Decimal
    Property Currency_ID As Short?
    Property Currency_Rate As Decimal?
    ReadOnly Property Tax_In_Single As Decimal
        Get
            Try
                ' Tax inside a tax-inclusive Price_In. Example: 120 at 20 gives 120 − 120 / 1.2 =
                ' 20. Any exception returns 0.
                Return Price_In - (Price_In / (1 + (Tax_In / 100)))
            Catch
                Return 0D
            End Try
        End Get
    End Property
    ReadOnly Property Tax_Out_Single As Decimal
        Get
            Try
                ' When Tax_Out is missing, Tax_Percent is used as the rate instead, if it is
                ' present.
                If Tax_Out Is Nothing Then
                    If Tax_Percent IsNot Nothing Then
                        Return Price_Out - (Price_Out / (1 + (Tax_Percent / 100)))
                    End If
                End If

                Return Price_Out - (Price_Out / (1 + (Tax_Out / 100)))
            Catch
                Return 0D
            End Try

        End Get
    End Property
    ReadOnly Property Amount_Out As Decimal
        Get
            ' A missing Currency_Rate makes .Value throw; the Catch leaves the rate at 1, and a
            ' zero rate is also replaced by 1. A missing Price_Out counts as 0. Example: 2 × 50 ×
            ' 1.1 = 110.
            Dim RateOut As Decimal = 1D
            Try
                RateOut = Currency_Rate.Value
            Catch
            End Try
            If RateOut = 0D Then RateOut = 1D

            Dim _Price_Out As Decimal = 0D
            If Price_Out Is Nothing Then
            Else
                _Price_Out = Price_Out.Value
            End If

            Return Quantity * _Price_Out * RateOut
        End Get
    End Property
    ''' <summary>
    ''' Returns DBNull.Value instead of a number when Price_In is missing or the computed base is
    ''' zero; a missing Tax_In counts as a 0 rate.
    ''' </summary>
    ReadOnly Property Incoming_Base As Object
        Get
            Dim TaxIn As Decimal = 0D
            If Tax_In IsNot Nothing Then
                TaxIn = Tax_In.Value
            End If
            If Price_In Is Nothing Then Return DBNull.Value
            Dim baseValue As Decimal = BaseFromTotal(Price_In.Value, TaxIn, -1)
            If baseValue = 0D Then Return DBNull.Value
            Return baseValue
        End Get
    End Property
    ReadOnly Property Incoming_Base_Total As Object
        Get
            Dim TaxIn As Decimal = 0D
            If Tax_In IsNot Nothing Then
                TaxIn = Tax_In.Value
            End If
            If Price_In Is Nothing Then Return DBNull.Value
            ' A zero Quantity also makes the total zero and therefore DBNull.Value.
            Dim total As Decimal = BaseFromTotal(Price_In.Value, TaxIn, -1) * Quantity
            If total = 0D Then Return DBNull.Value
            Return total
        End Get
    End Property
    ''' <summary>
    ''' Yields DBNull.Value only if the multiplication throws; Tax_Out_Single already catches its
    ''' own errors and returns 0.
    ''' </summary>
    Function Tax_Out_Amount() As Object
        Try
            Return Quantity * Tax_Out_Single
        Catch
            Return DBNull.Value
        End Try
    End Function
    Property Variations As String
    ReadOnly Property Variations_View As String
        Get
        End Get
    End Property
    ''' <summary>
    ''' The value is escaped with MySqlHelper.EscapeString and placed in single quotes. The table
    ''' name goes into the statement unchanged, and the row is matched by ID. Variations changes in
    ''' memory only after RunQuery returns; any exception returns False and leaves the property as
    ''' it was.
    ''' </summary>
    Function UpdateVariations(Variations As String, TableName As String) As Boolean
        Try
            Dim safeVariations As String = MySqlHelper.EscapeString(If(Variations, ""))
            Parent_Company.RunQuery($"UPDATE {TableName} SET variations = '{safeVariations}' WHERE id = {ID}; ", "", "")
            Me.Variations = Variations
            Return True
        Catch ex As Exception

        End Try
        Return False
    End Function
    Property Incoming As Decimal
    Property Outgoing As Decimal
    Property Account_Number As String
    ReadOnly Property Bank_Name As String
        Get
            ' Finds the bank account of the company on Parent_Company's connection whose Account
            ' equals Account_Number. The ?. operator gives Nothing when no account matches.
            Return Parent_Company.Parent_Connection.Company.Bank_Accounts.List.Find(Function(x) x.Account = Account_Number)?.Bank
        End Get
    End Property
    Property From_Account_Number As String
    Property Client_Name As String
    Property Description As String
End Class
