Namespace Controls.Incoming

    ''' <summary>
    ''' String formats the incoming-documents grids bind with.
    ''' </summary>
    Public NotInheritable Class Converters
        Public Const DateAndTime As String = "{0:dd.MM.yyyy HH:mm}"
        Public Const ShortDate As String = "{0:dd.MM.yyyy}"
        Public Const DecimalValue As String = "{0:N2}"
        Public Const Price As String = "{0:N2}"
        Public Const Amount As String = "{0:N2}"
    End Class
End Namespace
