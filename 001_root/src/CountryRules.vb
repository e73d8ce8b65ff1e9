''' <summary>
''' Builds a default Currency for a country with ID 0 and rate 1. Only Macedonia also gets a name
''' and description.
''' </summary>
Public Class CountryRules
    Public Class DefaultCurrency
        Inherits Currency

        Public Sub New(Country As CountryCode)
            Me.ID = 0
            Me.Rate = 1
            Select Case Country
                Case CountryCode.Macedonia
                    Me.Name = "МКД"
                    Me.Description = "Македонски денар"
            End Select
        End Sub
    End Class
End Class
