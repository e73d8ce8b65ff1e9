' Non-instantiable shared entry point forwarding daily closing to LegacyFiscalDeviceOperations and
' returning its string.
Namespace Controls.Financial
    Public NotInheritable Class FiscalDeviceAutomation
        Private Sub New()
        End Sub

        Public Shared Function RunDailyClosing() As String
            Return LegacyFiscalDeviceOperations.RunDailyClosing()
        End Function
    End Class
End Namespace
