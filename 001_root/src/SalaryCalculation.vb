''' <summary>
''' Keeps a plain-text trace log, session_trace.log, in the application base directory for the whole
''' process. Reset rewrites the file with a header and restarts the elapsed-time clock. Write
''' appends one timestamped line per call, measured from that clock. Without a Reset, elapsed time
''' counts from the module's first use and lines are added after whatever the file already holds.
''' Both methods share one lock, so lines from different threads never interleave. Both also discard
''' any exception, so tracing never fails the caller.
''' </summary>
Public Module SessionTraceLog

    Private ReadOnly LockObject As New Object()
    ''' <summary>
    ''' The reference point for the +ms column; only Reset reassigns it, and Write reads it under
    ''' the lock.
    ''' </summary>
    Private StartedAt As DateTime = DateTime.Now

    Public ReadOnly Property LogFilePath As String
        Get
            Return IO.Path.Combine(AppContext.BaseDirectory, "session_trace.log")
        End Get
    End Property

    Public Sub Reset(Optional reason As String = "")
        Try
            SyncLock LockObject
                StartedAt = DateTime.Now
                IO.Directory.CreateDirectory(AppContext.BaseDirectory)
                Dim header As String =
                    $"Session started: {DateTime.Now:yyyy-MM-dd HH:mm:ss.fff}{Environment.NewLine}" &
                    $"Base directory: {AppContext.BaseDirectory}{Environment.NewLine}" &
                    $"Reason: {reason}{Environment.NewLine}" &
                    New String("-"c, 120) & Environment.NewLine
                ' WriteAllText overwrites the file, so each Reset throws away every earlier line
                ' of the log.
                IO.File.WriteAllText(LogFilePath, header, Text.Encoding.UTF8)
            End SyncLock
        Catch
        End Try
    End Sub

    Public Sub Write(area As String, message As String)
        Try
            SyncLock LockObject
                Dim elapsed As TimeSpan = DateTime.Now - StartedAt
                ' Example: 1234.6 ms after Reset, on managed thread 7, gives "… | +    1235 ms | T
                ' 7 | area | message". CInt rounds the milliseconds, and the ,8 and ,2 specifiers
                ' right-align the numbers.
                Dim line As String =
                    $"{DateTime.Now:HH:mm:ss.fff} | +{CInt(elapsed.TotalMilliseconds),8} ms | T{Threading.Thread.CurrentThread.ManagedThreadId,2} | {area} | {message}{Environment.NewLine}"
                IO.File.AppendAllText(LogFilePath, line, Text.Encoding.UTF8)
            End SyncLock
        Catch
        End Try
    End Sub

End Module


''' <summary>
''' Holds one year's parameters for SalaryTaxRules: the amount that scales the contribution bases,
''' the rates given as percentages, the working hours and the rounding behaviour. Validate collects
''' every problem rather than stopping at the first one.
''' </summary>
Public Class SalarySettings

    Public Property Year As Integer
    Public Property ProsecnaMesecnaPlata As Decimal
    Public Property LicnoOsloboduvawe As Decimal
    Public Property StapkaZaZPIO As Decimal
    Public Property StapkaZaZZO As Decimal
    Public Property StapkaZaZZODopolnitelno As Decimal
    Public Property StapkaZaZOVoSlucajNaNevrabotenost As Decimal
    Public Property StapkaNaPDDP As Decimal
    Public Property RabSati As Integer
    ''' <summary>
    ''' With these defaults, the minimum contribution base is 0.5 times and the maximum is 12 times
    ''' ProsecnaMesecnaPlata, before the hour factor is applied.
    ''' </summary>
    Public Property MinimalnaOsnovicaRatio As Decimal = 0.5D
    Public Property NajvisokaOsnovicaMultiplier As Decimal = 12D
    Public Property ApplyContributionBaseByHours As Boolean = True
    Public Property BrutoNetoIndikator As String
    Public Property MesecnaGranicnaDanocnaOsnovica1 As Decimal
    Public Property MesecnaGranicnaDanocnaOsnovica2 As Decimal
    Public Property MesecnaGranicnaDanocnaOsnovica3 As Decimal
    Public Property MesecnaGranicnaDanocnaOsnovica4 As Decimal
    Public Property DanocnaStapka1 As Decimal
    Public Property DanocnaStapka2 As Decimal
    Public Property DanocnaStapka3 As Decimal
    Public Property DanocnaStapka4 As Decimal
    Public Property RoundToDecimals As Integer = 2
    Public Property ClampNegativeTaxBase As Boolean = True

    ''' <summary>
    ''' Only Year is set here; zero or a negative value means the current year. ProsecnaMesecnaPlata
    ''' stays zero, so the result fails Validate until it is filled in.
    ''' </summary>
    Public Shared Function Empty(Optional year As Integer = 0) As SalarySettings
        Return New SalarySettings With {.Year = If(year > 0, year, DateTime.Now.Year)}
    End Function

    Public Function Validate() As List(Of String)
        Dim errors As New List(Of String)

        If Me.Year < 2000 OrElse Me.Year > 2100 Then
            errors.Add("Invalid salary settings year.")
        End If
        If Me.ProsecnaMesecnaPlata <= 0 Then errors.Add("Average monthly salary is required.")
        If Me.LicnoOsloboduvawe < 0 Then errors.Add("Personal tax exemption cannot be negative.")
        If Me.StapkaZaZPIO < 0 Then errors.Add("ZPIO rate cannot be negative.")
        If Me.StapkaZaZZO < 0 Then errors.Add("ZZO rate cannot be negative.")
        If Me.StapkaZaZZODopolnitelno < 0 Then errors.Add("Additional ZZO rate cannot be negative.")
        If Me.StapkaZaZOVoSlucajNaNevrabotenost < 0 Then errors.Add("Unemployment contribution rate cannot be negative.")
        If Me.StapkaNaPDDP < 0 Then errors.Add("Personal tax rate cannot be negative.")
        ' Zero passes validation; SalaryTaxRules then ignores working hours and uses a factor of
        ' 1.
        If Me.RabSati < 0 Then errors.Add("Working hours cannot be negative.")
        If Me.MinimalnaOsnovicaRatio < 0 Then errors.Add("Minimum contribution base ratio cannot be negative.")
        If Me.NajvisokaOsnovicaMultiplier <= 0 Then errors.Add("Maximum contribution base multiplier is required.")
        If Me.RoundToDecimals < 0 OrElse Me.RoundToDecimals > 6 Then errors.Add("Rounding precision must be between 0 and 6.")

        Return errors
    End Function

    ''' <summary>
    ''' Throws InvalidOperationException with all Validate messages joined by new lines, and returns
    ''' quietly when there are none.
    ''' </summary>
    Public Sub EnsureValid()
        Dim errors As List(Of String) = Me.Validate()
        If errors.Count > 0 Then
            Throw New InvalidOperationException(String.Join(Environment.NewLine, errors))
        End If
    End Sub

End Class
