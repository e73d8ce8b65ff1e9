''' <summary>
''' Describes one row of the account plan: id, plan type, number, sub-account type, name and
''' description. Sub_Display turns the sub-account type into a Macedonian label for display.
''' </summary>
Public Class Accountent_Plan_Item
    Public Property ID As Integer
    Public Property Plan As Account_Plan_Type
    Public Property Number As String

    ''' <summary>
    ''' Bracketed because Sub is a reserved word in Visual Basic.
    ''' </summary>
    Public Property [Sub] As SubAccountType
    Public ReadOnly Property Sub_Display As String
        Get
            Select Case [Sub]
                Case SubAccountType.Clients
                    Return "клиенти"
                Case SubAccountType.BasicAssets
                    Return "основни средства"
                Case SubAccountType.BankAccounts
                    Return "банкарски сметки"
                Case SubAccountType.Articles
                    Return "артикли"
                Case SubAccountType.HumanResources
                    Return "човечки ресурси"
                Case SubAccountType.PLT
                    Return "плт"
                Case SubAccountType.IncomingDocument
                    Return "влезен документ"
                Case SubAccountType.OutgoingInvoice
                    Return "излезна фактура"
                Case SubAccountType.Taxes
                    Return "ддв стапки"
                Case SubAccountType.BasicAssetsDepreciation
                    Return "Амортизација на основни средства"
            End Select
            ' A type outside the listed cases yields Nothing rather than a label, so callers
            ' showing Sub_Display get an empty value for it.
            Return Nothing
        End Get
    End Property


    Public Property Name As String
    Public Property Description As String
End Class
