Partial Public Class ArticlesMain

    ''' <summary>
    ''' An in-store EAN-13 from the company's twelve-digit counter (Company.GetBarcode13). Closed
    ''' gives the check digit at the end, open a 0.
    ''' </summary>
    Private Function GenerateSystemBarcode(groupId As Integer?, closed As Boolean) As String
        Dim body = Company.GetBarcode13().ToString(Globalization.CultureInfo.InvariantCulture)
        Return If(closed, CloseEan13(body), body & "0")
    End Function

End Class
