''' <summary>
''' Holds one history record with nullable money fields and two derived prices. Ticket_Price adds
''' Amount and Service, counting a missing value as zero. Price_Home turns Amount into a
''' home-currency whole number through the untyped Rate. When Rate is missing, empty or zero, it
''' falls back to Amount plus Service. History_Item_Rekapitular only pairs a Type with an Amount and
''' an untyped Count.
''' </summary>
Public Class History_Item
    Public XX As Transporter
    Property ID As Integer
    Property UID As Integer
    Property Number As Integer
    Property Article_ID As Integer
    Property Article_Name As String
    Property Unit As String
    Property Type As String
    Property [Date] As Date
    Property Ticket As Integer?
    Property Relation As String
    Property Destination As String
    Property Service As Decimal?
    Property Amount As Decimal?
    ''' <summary>
    ''' The sum goes through Double and back to Decimal, so Amount 100 with Service Nothing gives
    ''' 100, and Amount 100 with Service 20 gives 120.
    ''' </summary>
    ReadOnly Property Ticket_Price As Decimal
        Get
            Dim A As Double = 0
            Try
                A = If(Amount, 0)
            Catch ex As Exception

            End Try
            Dim C As Double = 0
            Try
                C = If(Service, 0)
            Catch ex As Exception

            End Try
            Return A + C
        End Get
    End Property
    Property Incoming
    Property Outgoing
    Property State
    Property Currency_ID As Integer?
    Property Currency_Rate As Decimal?
    Property Currency
    ReadOnly Property Currency_Name As String
        Get

        End Get
    End Property
    Property Rate
    ''' <summary>
    ''' Returns Nothing only when Amount is Nothing. Rate is an untyped property, so it is tested
    ''' for Nothing, empty text and numeric zero before use.
    ''' </summary>
    ReadOnly Property Price_Home As Integer?
        Get
            If Amount Is Nothing Then
                Return Nothing
            Else
                If Rate Is Nothing OrElse Rate.ToString = "" OrElse Convert.ToDecimal(Rate) = 0 Then
                    'Мало веројатно да цена во Денари нема, но ова може да се искористи за проверка.
                    Dim DenaarskaOvaaCena As Integer? = Amount + Service

                    Return DenaarskaOvaaCena
                Else
                    Dim CenaVoDenari As Decimal = 0,
                        Kurs As Decimal = 0
                    ' Amount and Rate are parsed back from their text, and a value that fails to
                    ' parse stays 0. For example, Amount 10.5 and Rate 61.5 give 645.75, which
                    ' becomes 646 when assigned to the Integer.
                    Decimal.TryParse(Amount.ToString, CenaVoDenari)
                    Decimal.TryParse(Rate.ToString, Kurs)
                    Dim DenaarskaOvaaCena As Integer? = CenaVoDenari * Kurs

                    Return DenaarskaOvaaCena
                End If
            End If
        End Get
    End Property
    Property Tax As Decimal?
    Property Source_Table As String
    Property Source_ID As Integer?
    Property User_ID As Integer?
    Property Agency_ID As Integer?
    Property Passenger As String
    Property PC_Name As String
    Property Note As String
    Property Systime As String
    Property Quantity As Decimal
    Property Price_In As Decimal
    Property Price_Out As Decimal
    Property Action As String
End Class

Public Class History_Item_Rekapitular
    Property Type As String
    Property Amount As Decimal?
    Property Count
End Class
