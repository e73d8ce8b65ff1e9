''' <summary>
''' Translates fixed labels for orders, service status, login and printer settings through a
''' built-in table, and hands anything it does not know to TextTranslationData.Translate. Each table
''' row is an array of texts whose first entry is the Macedonian source, which E also makes the
''' row's key. Translate finds the row by exact ordinal match on that key. It then picks the entry
''' at the position given by the language's numeric value, so the column order of the rows has to
''' follow the LanguageX values.
''' </summary>
Public Module ToGoTextTranslation
    ''' <summary>
    ''' Column order per row: Macedonian, Albanian, Turkish, English, German, Italian, French,
    ''' Russian, Spanish, Serbian, Greek, Chinese, Arabic. No Romanian text appears, so a language
    ''' whose value is not a valid index into a row falls through to TextTranslationData. Adding a
    ''' language means inserting its text at the matching position in every row.
    ''' </summary>
    Private ReadOnly Texts As KeyValuePair(Of String, String())() = {
        E(New String() {"Нова нарачка", "Porosi e re", "Yeni sipariş", "New order", "Neue Bestellung", "Nuovo ordine", "Nouvelle commande", "Новый заказ", "Nuevo pedido", "Нова поруџбина", "Νέα παραγγελία", "新订单", "طلب جديد"}),
        E(New String() {"Нарачка", "Porosia", "Sipariş", "Order", "Bestellung", "Ordine", "Commande", "Заказ", "Pedido", "Поруџбина", "Παραγγελία", "订单", "الطلب"}),
        E(New String() {"Клиент", "Klienti", "Müşteri", "Customer", "Kunde", "Cliente", "Client", "Клиент", "Cliente", "Клијент", "Πελάτης", "客户", "العميل"}),
        E(New String() {"Артикли на нарачката", "Artikujt e porosisë", "Sipariş ürünleri", "Order items", "Bestellpositionen", "Articoli dell'ordine", "Articles de la commande", "Позиции заказа", "Artículos del pedido", "Ставке поруџбине", "Είδη παραγγελίας", "订单商品", "عناصر الطلب"}),
        E(New String() {"Последни 20 нарачки", "20 porositë e fundit", "Son 20 sipariş", "Last 20 orders", "Letzte 20 Bestellungen", "Ultimi 20 ordini", "20 dernières commandes", "Последние 20 заказов", "Últimos 20 pedidos", "Последњих 20 поруџбина", "Τελευταίες 20 παραγγελίες", "最近20个订单", "آخر 20 طلبا"}),
        E(New String() {"Изберете нарачка од левата страна", "Zgjidhni një porosi në të majtë", "Soldan bir sipariş seçin", "Select an order on the left", "Links eine Bestellung auswählen", "Seleziona un ordine a sinistra", "Sélectionnez une commande à gauche", "Выберите заказ слева", "Seleccione un pedido a la izquierda", "Изаберите поруџбину са леве стране", "Επιλέξτε παραγγελία αριστερά", "请从左侧选择订单", "اختر طلبا من اليسار"}),
        E(New String() {"Напредок на нарачката", "Përparimi i porosisë", "Sipariş ilerlemesi", "Order progress", "Bestellfortschritt", "Avanzamento ordine", "Progression de la commande", "Статус выполнения заказа", "Progreso del pedido", "Напредак поруџбине", "Πρόοδος παραγγελίας", "订单进度", "تقدم الطلب"}),
        E(New String() {"Прифати нарачка", "Prano porosinë", "Siparişi kabul et", "Accept order", "Bestellung annehmen", "Accetta ordine", "Accepter la commande", "Принять заказ", "Aceptar pedido", "Прихвати поруџбину", "Αποδοχή παραγγελίας", "接受订单", "قبول الطلب"}),
        E(New String() {"Отвори историја", "Hap historikun", "Geçmişi aç", "Open history", "Verlauf öffnen", "Apri cronologia", "Ouvrir l'historique", "Открыть историю", "Abrir historial", "Отвори историју", "Άνοιγμα ιστορικού", "打开历史记录", "فتح السجل"}),
        E(New String() {"Потврди", "Konfirmo", "Onayla", "Confirm", "Bestätigen", "Conferma", "Confirmer", "Подтвердить", "Confirmar", "Потврди", "Επιβεβαίωση", "确认", "تأكيد"}),
        E(New String() {"Причина за откажување", "Arsyeja e anulimit", "İptal nedeni", "Cancellation reason", "Stornierungsgrund", "Motivo dell'annullamento", "Motif d'annulation", "Причина отмены", "Motivo de cancelación", "Разлог отказивања", "Αιτία ακύρωσης", "取消原因", "سبب الإلغاء"}),
        E(New String() {"Корисници за сервисот", "Përdoruesit e shërbimit", "Servis kullanıcıları", "Service users", "Dienstbenutzer", "Utenti del servizio", "Utilisateurs du service", "Пользователи службы", "Usuarios del servicio", "Корисници сервиса", "Χρήστες υπηρεσίας", "服务用户", "مستخدمو الخدمة"}),
        E(New String() {"Најавни податоци", "Të dhënat e hyrjes", "Giriş bilgileri", "Login credentials", "Anmeldedaten", "Credenziali di accesso", "Identifiants de connexion", "Учетные данные", "Credenciales de acceso", "Подаци за пријаву", "Στοιχεία σύνδεσης", "登录凭据", "بيانات تسجيل الدخول"}),
        E(New String() {"Тестирај корисник", "Testo përdoruesin", "Kullanıcıyı test et", "Test user", "Benutzer testen", "Verifica utente", "Tester l'utilisateur", "Проверить пользователя", "Probar usuario", "Тестирај корисника", "Δοκιμή χρήστη", "测试用户", "اختبار المستخدم"}),
        E(New String() {"Зачувај шифрирано", "Ruaj të enkriptuar", "Şifreli kaydet", "Save encrypted", "Verschlüsselt speichern", "Salva crittografato", "Enregistrer chiffré", "Сохранить зашифрованно", "Guardar cifrado", "Сачувај шифровано", "Αποθήκευση κρυπτογραφημένα", "加密保存", "حفظ مشفر"}),
        E(New String() {"Подесување на принтер", "Cilësimet e printerit", "Yazıcı ayarları", "Printer settings", "Druckereinstellungen", "Impostazioni stampante", "Paramètres de l'imprimante", "Настройки принтера", "Configuración de impresora", "Подешавање штампача", "Ρυθμίσεις εκτυπωτή", "打印机设置", "إعدادات الطابعة"}),
        E(New String() {"Освежи", "Rifresko", "Yenile", "Refresh", "Aktualisieren", "Aggiorna", "Actualiser", "Обновить", "Actualizar", "Освежи", "Ανανέωση", "刷新", "تحديث"}),
        E(New String() {"Печати", "Printo", "Yazdır", "Print", "Drucken", "Stampa", "Imprimer", "Печать", "Imprimir", "Штампај", "Εκτύπωση", "打印", "طباعة"}),
        E(New String() {"Проверка на сервисот", "Kontrolli i shërbimit", "Servis kontrol ediliyor", "Checking service", "Dienst wird geprüft", "Verifica del servizio", "Vérification du service", "Проверка службы", "Comprobando servicio", "Провера сервиса", "Έλεγχος υπηρεσίας", "正在检查服务", "جار فحص الخدمة"}),
        E(New String() {"Сервисот работи", "Shërbimi funksionon", "Servis çalışıyor", "Service active", "Dienst aktiv", "Servizio attivo", "Service actif", "Служба работает", "Servicio activo", "Сервис ради", "Η υπηρεσία λειτουργεί", "服务正常", "الخدمة تعمل"}),
        E(New String() {"Сервисот доцни", "Shërbimi po vonon", "Servis gecikiyor", "Service delayed", "Dienst verzögert", "Servizio in ritardo", "Service retardé", "Служба задерживается", "Servicio retrasado", "Сервис касни", "Η υπηρεσία καθυστερεί", "服务延迟", "الخدمة متأخرة"}),
        E(New String() {"Сервисот не работи", "Shërbimi nuk funksionon", "Servis çalışmıyor", "Service unavailable", "Dienst nicht verfügbar", "Servizio non disponibile", "Service indisponible", "Служба недоступна", "Servicio no disponible", "Сервис не ради", "Η υπηρεσία δεν λειτουργεί", "服务不可用", "الخدمة لا تعمل"}),
        E(New String() {"Последна синхронизација", "Sinkronizimi i fundit", "Son eşitleme", "Last synchronization", "Letzte Synchronisierung", "Ultima sincronizzazione", "Dernière synchronisation", "Последняя синхронизация", "Última sincronización", "Последња синхронизација", "Τελευταίος συγχρονισμός", "上次同步", "آخر مزامنة"}),
        E(New String() {"Нема податоци од сервисот.", "Nuk ka të dhëna nga shërbimi.", "Servisten veri yok.", "No data from the service.", "Keine Daten vom Dienst.", "Nessun dato dal servizio.", "Aucune donnée du service.", "Нет данных от службы.", "No hay datos del servicio.", "Нема података од сервиса.", "Δεν υπάρχουν δεδομένα από την υπηρεσία.", "没有服务数据。", "لا توجد بيانات من الخدمة."})
    }

    Public Function Translate(sourceText As String, language As LanguageX) As String
        ' Blank or null input is returned as is, before any search.
        If String.IsNullOrWhiteSpace(sourceText) Then Return sourceText

        ' Linear search with case-sensitive ordinal comparison and no trimming, so a label with a
        ' trailing space misses here but may still match in TextTranslationData, which trims. When
        ' keys repeat, the first row wins.
        Dim item = Texts.FirstOrDefault(Function(value) String.Equals(value.Key, sourceText, StringComparison.Ordinal))
        ' KeyValuePair is a structure, so a miss yields a default pair whose Key is Nothing;
        ' checking the key is how a miss is told apart from a hit.
        If Not String.IsNullOrEmpty(item.Key) Then
            ' Example: for the row keyed "Печати", a language whose value is 3 selects the fourth
            ' entry, "Print", and value 0 returns the key itself.
            Dim index = CInt(language)
            ' A negative value, or one at or past the row length, skips the table and goes on to
            ' the fallback below.
            If index >= 0 AndAlso index < item.Value.Length Then Return item.Value(index)
        End If

        ' Texts missing from the table, and known texts with no column for the language, are
        ' resolved by the broader lookup chain.
        Return TextTranslationData.Translate(sourceText, language)
    End Function

    ''' <summary>
    ''' Makes a table row keyed by its first value; the whole array, key included, becomes the row,
    ''' so indices line up with language values. An empty argument list throws on values(0).
    ''' </summary>
    Private Function E(ParamArray values As String()) As KeyValuePair(Of String, String())
        Return New KeyValuePair(Of String, String())(values(0), values)
    End Function
End Module
