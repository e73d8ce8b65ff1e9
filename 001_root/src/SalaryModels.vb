''' <summary>
''' Holds plain data for salary code lists and beneficial-service entries; each class only stores
''' what its constructor receives, and SalaryCodeListEntry adds one derived member, a display string
''' built from its code and description.
''' </summary>
Public Class SalaryCodeListEntry
    Public Property Code As String
    Public Property Description As String
    Public Property LongDescription As String

    Public ReadOnly Property DisplayText As String
        Get
            ' Falls back to the code alone when the description is blank or repeats the code
            ' ignoring case, so code "001" with description "001" shows "001" instead of "001 -
            ' 001"; a null code on this path yields an empty string.
            If String.IsNullOrWhiteSpace(Description) OrElse String.Equals(Code, Description, StringComparison.OrdinalIgnoreCase) Then
                Return If(Code, "")
            End If

            Return $"{Code} - {Description}"
        End Get
    End Property

    Public Sub New(code As String, description As String, Optional longDescription As String = "")
        Me.Code = code
        Me.Description = description
        Me.LongDescription = longDescription
    End Sub
End Class

Public Class SalaryBeneficialServiceEntry
    Public Property Code As String
    Public Property CommencementDate As Date
    Public Property Coefficient As Decimal
    Public Property IncreaseTime As Decimal
    Public Property ExpiryDate As Date
    Public Property Description As String

    Public Sub New(code As String, commencementDate As Date, coefficient As Decimal, increaseTime As Decimal, expiryDate As Date, description As String)
        Me.Code = code
        Me.CommencementDate = commencementDate
        Me.Coefficient = coefficient
        Me.IncreaseTime = increaseTime
        Me.ExpiryDate = expiryDate
        Me.Description = description
    End Sub
End Class
