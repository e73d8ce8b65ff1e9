' Shows a modal restriction window for a blocked function, optionally attached to an owner window,
' and returns the license result the window holds once it closes.
Imports System.Windows

Public NotInheritable Class SyneNoDemoRestrictionPrompt
    Private Sub New()
    End Sub

    Public Shared Function Show(
        owner As Window,
        connection As User_Connection,
        blockedFunction As String,
        Optional detail As String = Nothing,
        Optional appVersion As String = Nothing
    ) As OfflineLicenseValidationResult
        Dim dialog As New SyneNoDemoRestrictionWindow(connection, blockedFunction, detail, appVersion)

        ' A null owner is allowed, and the window then opens without one.
        If owner IsNot Nothing Then
            dialog.Owner = owner
        End If

        dialog.ShowDialog()
        Return dialog.LicenseResult
    End Function
End Class
