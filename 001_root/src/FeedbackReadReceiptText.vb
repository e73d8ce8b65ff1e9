' Registers three translated labels with ApplicationTextCatalog once, from the shared constructor,
' and offers EnsureRegistered as the call that triggers that registration.
Imports TranslateX

Public NotInheritable Class FeedbackReadReceiptText
    Shared Sub New()
        ApplicationTextCatalog.Register("Прочитано", "Lexuar", "Okundu", "Read", "Gelesen", "Letto", "Lu", "Прочитано", "Leído", "Прочитано", "Διαβάστηκε", "已读", "مقروءة")
        ApplicationTextCatalog.Register("Непрочитано", "Palexuar", "Okunmadı", "Unread", "Ungelesen", "Non letto", "Non lu", "Не прочитано", "No leído", "Непрочитано", "Δεν διαβάστηκε", "未读", "غير مقروءة")
        ApplicationTextCatalog.Register("Прочитаност", "Statusi i leximit", "Okunma durumu", "Read status", "Lesestatus", "Stato di lettura", "Statut de lecture", "Статус прочтения", "Estado de lectura", "Статус читања", "Κατάσταση ανάγνωσης", "阅读状态", "حالة القراءة")
    End Sub

    ''' <summary>
    ''' Has no body; calling it makes VB run the shared constructor first, which performs the
    ''' registrations.
    ''' </summary>
    Public Shared Sub EnsureRegistered()
    End Sub

    Private Sub New()
    End Sub
End Class
