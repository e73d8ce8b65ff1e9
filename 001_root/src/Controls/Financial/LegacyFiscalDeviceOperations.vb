' Drives fiscal cash registers through external command-line programs. Each operation reads the
' chosen device from per-user VB settings, writes a command file in the layout that device's
' program expects, and starts that program hidden for a bounded wait. The flow is
' GetSelectedDevice, then the LegacyId branch, then WriteLegacyFile, then RunHiddenProcess or
' RunSeverecBatch. Several fiscal32 commands begin with GetSpecToggleCharacter's result. That
' stored character flips on every call, so consecutive command files alternate their first
' character.
Imports System.IO
Imports System.Text
Imports Microsoft.Win32

Namespace Controls.Financial
    ''' <summary>
    ''' The private constructor and NotInheritable make this a holder of shared members only. All
    ''' persistent state lives in registry settings and the command files, not in fields.
    ''' </summary>
    Friend NotInheritable Class LegacyFiscalDeviceOperations
        Private Sub New()
        End Sub

        ''' <summary>
        ''' GetSetting and SaveSetting store the device type and COM port under this application and
        ''' section name, in the current user's VB program-settings registry area.
        ''' </summary>
        Private Const AppName As String = "Syneno2"
        Private Const SectionName As String = "Fiscal"
        Private Const DeviceTypeKeyName As String = "DeviceType"
        Private Const ComPortKeyName As String = "ComPort"
        ''' <summary>
        ''' Read and written only by GetSpecToggleCharacter, under a separate application name from
        ''' the device settings.
        ''' </summary>
        Private Const SpecSectionName As String = "SpecZnak"
        Private Const SpecKeyName As String = "PF550"

        ''' <summary>
        ''' SettingValue is the number persisted in the settings, and LegacyId picks the command
        ''' branch in the Run methods. The two differ for one entry: a stored 4 runs the Case 3
        ''' branches. ToString falls back to the type name when DisplayName is Nothing.
        ''' </summary>
        Friend NotInheritable Class DeviceOption
            Public Property SettingValue As Integer
            Public Property LegacyId As Integer
            Public Property DisplayName As String

            Public Overrides Function ToString() As String
                Return If(DisplayName, MyBase.ToString())
            End Function
        End Class

        ''' <summary>
        ''' Builds a new list on every call, so callers may modify it freely. The mapping of
        ''' SettingValue to LegacyId is 0 to 1, 1 to 2, 4 to 3 and 5 to 5.
        ''' </summary>
        Friend Shared Function GetAvailableDevices() As List(Of DeviceOption)
            Return New List(Of DeviceOption) From {
                New DeviceOption With {.SettingValue = 0, .LegacyId = 1, .DisplayName = "PF550 / PF-700"},
                New DeviceOption With {.SettingValue = 1, .LegacyId = 2, .DisplayName = "SY250"},
                New DeviceOption With {.SettingValue = 4, .LegacyId = 3, .DisplayName = "David / FX-1300"},
                New DeviceOption With {.SettingValue = 5, .LegacyId = 5, .DisplayName = "Duna / Severec"}
            }
        End Function

        ''' <summary>
        ''' A setting that is missing or not an integer becomes 1. A stored "4" resolves to the
        ''' entry with LegacyId 3. A stored "2" parses but matches nothing, so it falls back to
        ''' SettingValue 1, which is LegacyId 2.
        ''' </summary>
        Friend Shared Function GetSelectedDevice() As DeviceOption
            Dim settingValue As Integer
            If Not Integer.TryParse(GetSetting(AppName, SectionName, DeviceTypeKeyName, "1"), settingValue) Then
                settingValue = 1
            End If

            Dim devices = GetAvailableDevices()
            ' First cannot throw, because GetAvailableDevices always contains an entry with
            ' SettingValue 1.
            Return If(devices.FirstOrDefault(Function(x) x.SettingValue = settingValue), devices.First(Function(x) x.SettingValue = 1))
        End Function

        ''' <summary>
        ''' The value is not checked against the list. An unknown value is saved as is and later
        ''' resolves to the fallback in GetSelectedDevice.
        ''' </summary>
        Friend Shared Sub SaveSelectedDevice(settingValue As Integer)
            SaveSetting(AppName, SectionName, DeviceTypeKeyName, settingValue.ToString())
        End Sub

        ''' <summary>
        ''' Returns an empty string when no port has been saved yet.
        ''' </summary>
        Friend Shared Function GetSavedComPort() As String
            Return GetSetting(AppName, SectionName, ComPortKeyName, String.Empty)
        End Function

        Friend Shared Sub SaveComPort(portName As String)
            ' A Nothing port is stored as an empty string, so GetSavedComPort never sees a missing
            ' value after a save.
            SaveSetting(AppName, SectionName, ComPortKeyName, If(portName, String.Empty))
        End Sub

        Friend Shared Function GetAvailableComPorts() As List(Of String)
            ' Each value under this key holds a serial port name. If the key is missing, for
            ' example on a machine with no serial ports, the method returns an empty list instead
            ' of throwing.
            Using key = Registry.LocalMachine.OpenSubKey("HARDWARE\DEVICEMAP\SERIALCOMM")
                If key Is Nothing Then
                    Return New List(Of String)()
                End If

                ' Non-string and blank values are dropped. Duplicates are removed ignoring case.
                ' Sorting is textual, so COM10 comes before COM2.
                Return key.GetValueNames().
                    Select(Function(name) TryCast(key.GetValue(name), String)).
                    Where(Function(name) Not String.IsNullOrWhiteSpace(name)).
                    Distinct(StringComparer.OrdinalIgnoreCase).
                    OrderBy(Function(name) name, StringComparer.OrdinalIgnoreCase).
                    ToList()
            End Using
        End Function

        ''' <summary>
        ''' Each Case pairs a command file with the program that reads it. The Case 3 and Case 5
        ''' branches launch prebuilt files or batches without writing anything. Case Else is reached
        ''' only by a LegacyId that GetAvailableDevices does not currently produce.
        ''' </summary>
        Friend Shared Function RunDailyClosing() As String
            Dim device = GetSelectedDevice()

            Select Case device.LegacyId
                Case 1
                    ' The toggle is consumed before the program starts. If the start then fails,
                    ' the stored character has still flipped.
                    WriteLegacyFile("C:\fiskalna\pf500.in", CStr(GetSpecToggleCharacter()) & "E")
                    RunHiddenProcess("C:\fiskalna\fiscal32.exe", "C:\fiskalna\pf500.in", 2000)
                Case 2
                    WriteLegacyFile("C:\fiskalna\pf500.in", "*EZ" & vbTab)
                    RunHiddenProcess("C:\fiskalna\fiscal32.exe", "C:\fiskalna\pf500.in", 2000)
                Case 3
                    RunHiddenProcess("C:\david32\david32.exe", "C:\david32\Dneven_so.txt", 2000)
                Case 5
                    RunHiddenProcess("C:\duna\DNEVEN.bat", String.Empty, 2000)
                Case Else
                    Throw New InvalidOperationException("Неподдржан фискален уред.")
            End Select

            Return $"Извршено: дневно затворање за {device.DisplayName}."
        End Function

        ''' <summary>
        ''' Same device dispatch as RunDailyClosing, with different command strings, files and batch
        ''' names.
        ''' </summary>
        Friend Shared Function RunControlBill() As String
            Dim device = GetSelectedDevice()

            Select Case device.LegacyId
                Case 1
                    WriteLegacyFile("C:\fiskalna\pf500.in", CStr(GetSpecToggleCharacter()) & "E2")
                    RunHiddenProcess("C:\fiskalna\fiscal32.exe", "C:\fiskalna\pf500.in", 2000)
                Case 2
                    WriteLegacyFile("C:\fiskalna\pf500.in", "'EX" & vbTab)
                    RunHiddenProcess("C:\fiskalna\fiscal32.exe", "C:\fiskalna\pf500.in", 2000)
                Case 3
                    RunHiddenProcess("C:\david32\david32.exe", "C:\david32\Dneven_bez.txt", 2000)
                Case 5
                    RunHiddenProcess("C:\duna\KONTROLEN.bat", String.Empty, 2000)
                Case Else
                    Throw New InvalidOperationException("Неподдржан фискален уред.")
            End Select

            Return $"Извршено: контролен извештај за {device.DisplayName}."
        End Function

        ''' <summary>
        ''' Only LegacyId 1 and 2 are supported. Both get the toggled prefix, then "=", then local
        ''' time as two-digit day, month and year plus 24-hour hours and minutes.
        ''' </summary>
        Friend Shared Function RunSetDateTime() As String
            Dim device = GetSelectedDevice()

            Select Case device.LegacyId
                Case 1, 2
                    WriteLegacyFile("C:\fiskalna\pf500.in", CStr(GetSpecToggleCharacter()) & "=" & Now.ToString("dd-MM-yy HH:mm"))
                    RunHiddenProcess("C:\fiskalna\fiscal32.exe", "C:\fiskalna\pf500.in", 2000)
                Case Else
                    Throw New InvalidOperationException("Подесување време не е поддржано за овој уред.")
            End Select

            Return $"Извршено: подесување време за {device.DisplayName}."
        End Function

        ''' <summary>
        ''' The amount must be a positive whole number. With LegacyId 1 and a stored "(", an amount
        ''' of 500 writes "(F500".
        ''' </summary>
        Friend Shared Function RunCashIn(amount As Integer) As String
            If amount <= 0 Then Throw New ArgumentOutOfRangeException(NameOf(amount), "Сумата мора да биде поголема од нула.")

            Select Case GetSelectedDevice().LegacyId
                Case 1
                    WriteLegacyFile("C:\fiskalna\pf500.in", CStr(GetSpecToggleCharacter()) & "F" & amount)
                    ' Cash operations through fiscal32 wait 3000 ms, while the other programs get
                    ' 2000 ms.
                    RunHiddenProcess("C:\fiskalna\fiscal32.exe", "C:\fiskalna\pf500.in", 3000)
                Case 2
                    WriteLegacyFile("C:\fiskalna\pf500.in", "(F0" & vbTab & amount.ToString() & vbTab)
                    RunHiddenProcess("C:\fiskalna\fiscal32.exe", "C:\fiskalna\pf500.in", 3000)
                Case 3
                    WriteLegacyFile("C:\david32\pari.txt", "CF" & amount)
                    RunHiddenProcess("C:\david32\david32.exe", "C:\david32\pari.txt", 2000)
                Case 5
                    ' Writes a multi-line command file, then launches the batch through
                    ' RunSeverecBatch instead of RunHiddenProcess.
                    WriteLegacyFile("C:\duna\Sluzbeni.in", " F+" & amount & Environment.NewLine & "#5" & vbTab & Environment.NewLine & "%8" & Environment.NewLine)
                    RunSeverecBatch("SLUZBENI.bat", 2000)
                Case Else
                    Throw New InvalidOperationException("Неподдржан фискален уред.")
            End Select

            Return $"Извршено: внес на {amount}."
        End Function

        ''' <summary>
        ''' Mirrors RunCashIn with a minus sign or the alternate command. An amount of 500 with
        ''' LegacyId 3 writes "CF-500".
        ''' </summary>
        Friend Shared Function RunCashOut(amount As Integer) As String
            If amount <= 0 Then Throw New ArgumentOutOfRangeException(NameOf(amount), "Сумата мора да биде поголема од нула.")

            Select Case GetSelectedDevice().LegacyId
                Case 1
                    WriteLegacyFile("C:\fiskalna\pf500.in", CStr(GetSpecToggleCharacter()) & "F-" & amount)
                    RunHiddenProcess("C:\fiskalna\fiscal32.exe", "C:\fiskalna\pf500.in", 3000)
                Case 2
                    WriteLegacyFile("C:\fiskalna\pf500.in", ")F1" & vbTab & amount.ToString() & vbTab)
                    RunHiddenProcess("C:\fiskalna\fiscal32.exe", "C:\fiskalna\pf500.in", 3000)
                Case 3
                    WriteLegacyFile("C:\david32\pari.txt", "CF-" & amount)
                    RunHiddenProcess("C:\david32\david32.exe", "C:\david32\pari.txt", 2000)
                Case 5
                    WriteLegacyFile("C:\duna\Sluzbeni.in", " F-" & amount & Environment.NewLine & "#5" & vbTab & Environment.NewLine & "%8" & Environment.NewLine)
                    RunSeverecBatch("SLUZBENI.bat", 2000)
                Case Else
                    Throw New InvalidOperationException("Неподдржан фискален уред.")
            End Select

            Return $"Извршено: износ на {amount}."
        End Function

        ''' <summary>
        ''' Equal dates are allowed; only a toDate earlier than fromDate is rejected.
        ''' </summary>
        Friend Shared Function RunPeriodicalReport(fromDate As Date, toDate As Date) As String
            If toDate < fromDate Then
                Throw New InvalidOperationException("Датумот 'до' не смее да биде пред датумот 'од'.")
            End If

            Select Case GetSelectedDevice().LegacyId
                Case 1, 2
                    ' fiscal32 takes tab-separated dates with dashes, while the other two programs
                    ' take ddMMyy pairs separated by a comma.
                    WriteLegacyFile("C:\fiskalna\periodicen.txt", CStr(GetSpecToggleCharacter()) & "^0" & vbTab & fromDate.ToString("dd-MM-yy") & vbTab & toDate.ToString("dd-MM-yy") & vbTab)
                    RunHiddenProcess("C:\fiskalna\fiscal32.exe", "C:\fiskalna\periodicen.txt", 3000)
                Case 3
                    WriteLegacyFile("C:\david32\periodicen.txt", "7O" & fromDate.ToString("ddMMyy") & "," & toDate.ToString("ddMMyy"))
                    RunHiddenProcess("C:\david32\david32.exe", "C:\david32\periodicen.txt", 2000)
                Case 5
                    WriteLegacyFile("C:\duna\period.in", "!O" & fromDate.ToString("ddMMyy") & "," & toDate.ToString("ddMMyy"))
                    RunHiddenProcess("C:\duna\PERIODICEN.bat", String.Empty, 2000)
                Case Else
                    Throw New InvalidOperationException("Неподдржан фискален уред.")
            End Select

            Return $"Извршено: периодичен извештај {fromDate:dd.MM.yyyy} - {toDate:dd.MM.yyyy}."
        End Function

        ''' <summary>
        ''' Returns the stored character and saves its opposite. The first call returns "(" and
        ''' stores ")", and the next returns ")" and stores "(". Any other stored text returns its
        ''' first character and stores "(". An empty value returns "(".
        ''' </summary>
        Private Shared Function GetSpecToggleCharacter() As Char
            Dim currentValue = GetSetting("xnet", SpecSectionName, SpecKeyName, "(")
            SaveSetting("xnet", SpecSectionName, SpecKeyName, If(currentValue = "(", ")", "("))
            Return If(String.IsNullOrEmpty(currentValue), "("c, currentValue(0))
        End Function

        Private Shared Sub WriteLegacyFile(filePath As String, content As String)
            Dim directoryName = Path.GetDirectoryName(filePath)
            ' The folder is never created here. A missing program folder fails before the file is
            ' written, and an existing file is overwritten.
            If Not String.IsNullOrWhiteSpace(directoryName) AndAlso Not Directory.Exists(directoryName) Then
                Throw New DirectoryNotFoundException($"Не постои папката: {directoryName}")
            End If

            ' Code page 1251 is only available on .NET Core and later after this provider is
            ' registered.
            Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
            File.WriteAllText(filePath, content, Encoding.GetEncoding(1251))
        End Sub

        Private Shared Sub RunHiddenProcess(fileName As String, arguments As String, waitMs As Integer)
            If Not File.Exists(fileName) Then
                Throw New FileNotFoundException($"Не е пронајдена датотеката: {fileName}", fileName)
            End If

            ' UseShellExecute lets batch files be launched directly. The working directory is set
            ' to the program's own folder.
            Using startedProcess = Process.Start(New ProcessStartInfo() With {
                .FileName = fileName,
                .Arguments = If(arguments, String.Empty),
                .UseShellExecute = True,
                .CreateNoWindow = True,
                .WindowStyle = ProcessWindowStyle.Hidden,
                .WorkingDirectory = Path.GetDirectoryName(fileName)
            })
                ' Process.Start can return Nothing with shell execute when no new process is
                ' started.
                If startedProcess Is Nothing Then
                    Throw New InvalidOperationException($"Не може да се стартува: {fileName}")
                End If

                ' Waits at most waitMs. The program is not stopped when the wait ends, and it may
                ' still be running after the method returns.
                startedProcess.WaitForExit(waitMs)
            End Using
        End Sub

        ''' <summary>
        ''' Interaction.Shell takes no working directory, so the process-wide current directory is
        ''' switched to C:\duna for the launch. Any other thread sees that change until it is
        ''' restored.
        ''' </summary>
        Private Shared Sub RunSeverecBatch(fileName As String, waitMs As Integer)
            Dim duna = "C:\duna"
            Dim fullPath = Path.Combine(duna, fileName)
            If Not File.Exists(fullPath) Then
                Throw New FileNotFoundException($"Не е пронајдена датотеката: {fullPath}", fullPath)
            End If

            Dim previousDirectory = Environment.CurrentDirectory
            Try
                Environment.CurrentDirectory = duna
                ' Hidden window, waiting at most waitMs for the batch to finish.
                Interaction.Shell(fullPath, AppWinStyle.Hide, True, waitMs)
            Finally
                ' The previous directory is restored only if it still exists. Otherwise the
                ' current directory stays C:\duna.
                If Not String.IsNullOrWhiteSpace(previousDirectory) AndAlso Directory.Exists(previousDirectory) Then
                    Environment.CurrentDirectory = previousDirectory
                End If
            End Try
        End Sub
    End Class
End Namespace
