''' <summary>
''' Per-contract detail under an MpinCalculationSt row, with dates held as already formatted
''' strings; the builder leaves them Nothing when no usable date exists.
''' </summary>
Public Class MpinCalculationStDetail
    Inherits BaseEntity

    ''' <summary>
    ''' The builder always sets 1 here, since it creates exactly one detail per employee row.
    ''' </summary>
    Public Property RedenBroj As Integer
    Public Property SifraRabotenOdnos As String
    Public Property BrojDogovor As String
    Public Property DatumPocetok As String
    Public Property DatumZavrsuvanje As String
    Public Property DenoviStaz As Integer
    Public Property SifraTipRabotenCas As String
    Public Property SifraDvizenje As String
    Public Property SifraPodracnoZdravstvo As String
    Public Property SifraOsloboduvanje As String
    Public Property NadlezenOrganEdb As String
    Public Property BrojCasovi As Integer
    Public Property BrutoIznos As Decimal
End Class
