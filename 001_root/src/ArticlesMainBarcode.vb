Partial Public Class ArticlesMain

    ''' <summary>
    ''' An in-store EAN-13 for an article of the group: 2, the group in three digits and the next
    ''' free eight-digit number among the company's barcodes with that start. Closed gives the check
    ''' digit at the end, open a 0.
    ''' </summary>
    Private Function GenerateSystemBarcode(groupId As Integer?, closed As Boolean) As String
        Dim prefix = "2" & (groupId.GetValueOrDefault() Mod 1000).ToString("000", Globalization.CultureInfo.InvariantCulture)
        Dim used = If(Company?.Articles?.List, New List(Of Article)).
            Select(Function(article) If(article?.Barcode, "").Trim()).
            Where(Function(barcode) barcode.Length = 13 AndAlso barcode.StartsWith(prefix, StringComparison.Ordinal) AndAlso barcode.All(AddressOf Char.IsDigit)).
            Select(Function(barcode) Long.Parse(barcode.Substring(4, 8), Globalization.CultureInfo.InvariantCulture))
        Dim body = prefix & ((If(used.Any(), used.Max(), 0L) + 1L) Mod 100000000L).ToString("00000000", Globalization.CultureInfo.InvariantCulture)
        Return If(closed, CloseEan13(body), body & "0")
    End Function

End Class
