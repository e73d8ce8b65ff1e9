''' <summary>
''' Keeps display strings in a two-level table, TranslateID to LanguageX to text, and answers
''' lookups through GetText with fallbacks. The field initializer builds every row through Texts
''' from eleven positional strings, and Texts also fills Kineski, Arapski and Romanski with the
''' English text. The constructor then overwrites the Chinese and Arabic slots for the listed keys
''' and the Romanian slot for some of them. That order matters because those setters only touch rows
''' that already exist. GetText tries the requested language, then Makedonski, then the key's name.
''' </summary>
Class LangData
    ''' <summary>
    ''' Each row's eleven arguments follow Texts' parameter order, starting with Makedonski and
    ''' ending with Grcki, so a misplaced string lands under the wrong language without any error.
    ''' Keys must be distinct, because the collection initializer calls Dictionary.Add, which throws
    ''' on a repeated TranslateID when the object is built. Strings containing {0} carry a
    ''' placeholder, and GetText returns them unformatted.
    ''' </summary>
    Private ReadOnly Translations As New Dictionary(Of TranslateID, Dictionary(Of LanguageX, String)) From {
        {TranslateID.Username, Texts("Корисничко име", "Emri i perdoruesit", "Kullanici adi", "Username", "Benutzername", "Nome utente", "Nom d'utilisateur", "Imya polzovatelya", "Nombre de usuario", "Korisnicko ime", "Onoma xristi")},
        {TranslateID.Password, Texts("Лозинка", "Fjalekalimi", "Sifre", "Password", "Passwort", "Password", "Mot de passe", "Parol", "Contrasena", "Lozinka", "Kodikos prosvasis")},
        {TranslateID.SignIn, Texts("Најава", "Hyr", "Giris yap", "Sign in", "Anmelden", "Accedi", "Se connecter", "Voyti", "Iniciar sesion", "Prijavi se", "Syndesi")},
        {TranslateID.SigningIn, Texts("Се најавува...", "Duke hyre...", "Giris yapiliyor...", "Signing in...", "Anmeldung lauft...", "Accesso in corso...", "Connexion...", "Vhod...", "Iniciando sesion...", "Prijava...", "Syndesi...")},
        {TranslateID.EnterUsername, Texts("Внесете корисничко име.", "Shkruani emrin e perdoruesit.", "Kullanici adini girin.", "Enter your username.", "Geben Sie Ihren Benutzernamen ein.", "Inserisci il nome utente.", "Saisissez votre nom d'utilisateur.", "Vvedite imya polzovatelya.", "Ingrese su nombre de usuario.", "Unesite korisnicko ime.", "Eisagete onoma xristi.")},
        {TranslateID.EnterPassword, Texts("Внесете лозинка.", "Shkruani fjalekalimin.", "Sifreyi girin.", "Enter your password.", "Geben Sie Ihr Passwort ein.", "Inserisci la password.", "Saisissez votre mot de passe.", "Vvedite parol.", "Ingrese su contrasena.", "Unesite lozinku.", "Eisagete kodiko prosvasis.")},
        {TranslateID.SigningInStatus, Texts("Се најавувате во root системот. Почекајте.", "Duke u lidhur me sistemin root. Ju lutem prisni.", "root sistemine giris yapiliyor. Lutfen bekleyin.", "Signing in to the root system. Please wait.", "Anmeldung am root-System. Bitte warten.", "Accesso al sistema root. Attendere.", "Connexion au systeme root. Veuillez patienter.", "Vhod v sistemu root. Pozhaluysta, podozhdite.", "Iniciando sesion en el sistema root. Espere.", "Prijava u root sistem. Sacekajte.", "Syndesi sto systima root. Perimenete.")},
        {TranslateID.AuthenticationNoResult, Texts("Барањето за најава не врати резултат.", "Kerkesa per hyrje nuk ktheu rezultat.", "Kimlik dogrulama istegi sonuc dondurmedi.", "The authentication request did not return a result.", "Die Authentifizierungsanfrage hat kein Ergebnis geliefert.", "La richiesta di autenticazione non ha restituito risultati.", "La demande d'authentification n'a renvoye aucun resultat.", "Zapros autentifikatsii ne vernul rezultat.", "La solicitud de autenticacion no devolvio resultado.", "Zahtev za autentifikaciju nije vratio rezultat.", "To aitima authentikopoiisis den epestrepse apotelesma.")},
        {TranslateID.AuthenticationFailed, Texts("Најавата не беше успешна.", "Hyrja nuk ishte e suksesshme.", "Kimlik dogrulama basarisiz oldu.", "Authentication was not successful.", "Die Authentifizierung war nicht erfolgreich.", "Autenticazione non riuscita.", "L'authentification a echoue.", "Autentifikatsiya ne udalas.", "La autenticacion no fue exitosa.", "Autentifikacija nije uspela.", "I authentikopoiisi apetixe.")},
        {TranslateID.AuthenticationError, Texts("Грешка при најава: {0}", "Gabim gjate hyrjes: {0}", "Giris hatasi: {0}", "Authentication error: {0}", "Authentifizierungsfehler: {0}", "Errore di autenticazione: {0}", "Erreur d'authentification : {0}", "Oshibka autentifikatsii: {0}", "Error de autenticacion: {0}", "Greska pri prijavi: {0}", "Sfalma authentikopoiisis: {0}")},
        {TranslateID.AuthenticationResult, Texts("Резултат од најава", "Rezultati i hyrjes", "Giris sonucu", "Authentication result", "Authentifizierungsergebnis", "Risultato autenticazione", "Resultat d'authentification", "Rezultat autentifikatsii", "Resultado de autenticacion", "Rezultat prijave", "Apotelesma syndesis")},
        {TranslateID.AuthenticationSucceeded, Texts("Најавата е успешна. Вчитани се {0} конекција/и.", "Hyrja u krye. U ngarkuan {0} lidhje.", "Giris basarili. {0} baglanti yuklendi.", "Authentication succeeded. Loaded {0} connection(s).", "Anmeldung erfolgreich. {0} Verbindung(en) geladen.", "Accesso riuscito. Caricate {0} connessioni.", "Authentification reussie. {0} connexion(s) chargee(s).", "Autentifikatsiya uspeshna. Zagruzheno podklyucheniy: {0}.", "Autenticacion correcta. Se cargaron {0} conexiones.", "Prijava uspesna. Ucitano {0} konekcija.", "Epitychis syndesi. Fortothikan {0} syndeseis.")},
        {TranslateID.LoginUsernameResult, Texts("Корисничко име: {0}", "Emri i perdoruesit: {0}", "Kullanici adi: {0}", "Username: {0}", "Benutzername: {0}", "Nome utente: {0}", "Nom d'utilisateur : {0}", "Imya polzovatelya: {0}", "Nombre de usuario: {0}", "Korisnicko ime: {0}", "Onoma xristi: {0}")},
        {TranslateID.LoginConnectionsResult, Texts("Конекции: {0}", "Lidhje: {0}", "Baglantilar: {0}", "Connections: {0}", "Verbindungen: {0}", "Connessioni: {0}", "Connexions : {0}", "Podklyucheniya: {0}", "Conexiones: {0}", "Konekcije: {0}", "Syndeseis: {0}")},
        {TranslateID.AvailableConnections, Texts("Достапни конекции", "Lidhjet e disponueshme", "Mevcut baglantilar", "Available connections", "Verfugbare Verbindungen", "Connessioni disponibili", "Connexions disponibles", "Dostupnye podklyucheniya", "Conexiones disponibles", "Dostupne konekcije", "Diathesimes syndeseis")},
        {TranslateID.MoreInfoPrefix, Texts("За повеќе информации посетете не на ", "Per me shume informata na vizitoni ne ", "Daha fazla bilgi icin bizi ziyaret edin: ", "For more information visit us at ", "Weitere Informationen finden Sie unter ", "Per maggiori informazioni visitaci su ", "Pour plus d'informations, visitez ", "Dlya dopolnitelnoy informatsii posetite ", "Para mas informacion visitenos en ", "Za vise informacija posetite nas na ", "Gia perissoteres plirofories episkefteite ")},
        {TranslateID.UnknownUser, Texts("Непознат корисник", "Perdorues i panjohur", "Bilinmeyen kullanici", "Unknown user", "Unbekannter Benutzer", "Utente sconosciuto", "Utilisateur inconnu", "Neizvestnyy polzovatel", "Usuario desconocido", "Nepoznat korisnik", "Agnostos xristis")},
        {TranslateID.UserNumber, Texts("Корисник #{0}", "Perdoruesi #{0}", "Kullanici #{0}", "User #{0}", "Benutzer #{0}", "Utente #{0}", "Utilisateur #{0}", "Polzovatel #{0}", "Usuario #{0}", "Korisnik #{0}", "Xristis #{0}")},
        {TranslateID.NoConnectionData, Texts("Нема податоци за конекција", "Nuk ka te dhena per lidhjen", "Baglanti verisi yok", "No connection data", "Keine Verbindungsdaten", "Nessun dato connessione", "Aucune donnee de connexion", "Net dannyh podklyucheniya", "Sin datos de conexion", "Nema podataka o konekciji", "Den yparchoun dedomena syndesis")},
        {TranslateID.NoDatabase, Texts("нема база", "pa baze", "veritabani yok", "no database", "keine Datenbank", "nessun database", "aucune base", "net bazy", "sin base de datos", "nema baze", "choris vasi")},
        {TranslateID.Language, Texts("Јазик", "Gjuha", "Dil", "Language", "Sprache", "Lingua", "Langue", "Yazyk", "Idioma", "Jezik", "Glossa")}
    }

    Public Sub New()
        ' Replaces the English copies that Texts put in the Kineski and Arapski slots. The row
        ' dictionary is the same object held in Translations, so later GetText calls see the
        ' change. For example, after this line GetText(LanguageX.Kineski, TranslateID.Username)
        ' returns 用户名 instead of Username.
        SetText(TranslateID.Username, "用户名", "اسم المستخدم")
        SetText(TranslateID.Password, "密码", "كلمة المرور")
        SetText(TranslateID.SignIn, "登录", "تسجيل الدخول")
        SetText(TranslateID.SigningIn, "正在登录...", "جار تسجيل الدخول...")
        SetText(TranslateID.EnterUsername, "请输入用户名。", "أدخل اسم المستخدم.")
        SetText(TranslateID.EnterPassword, "请输入密码。", "أدخل كلمة المرور.")
        SetText(TranslateID.SigningInStatus, "正在登录 root 系统，请稍候。", "جار تسجيل الدخول إلى نظام root. يرجى الانتظار.")
        SetText(TranslateID.AuthenticationNoResult, "身份验证请求没有返回结果。", "لم يرجع طلب المصادقة نتيجة.")
        SetText(TranslateID.AuthenticationFailed, "身份验证未成功。", "لم تنجح المصادقة.")
        SetText(TranslateID.AuthenticationError, "身份验证错误：{0}", "خطأ في المصادقة: {0}")
        SetText(TranslateID.AuthenticationResult, "身份验证结果", "نتيجة المصادقة")
        SetText(TranslateID.AuthenticationSucceeded, "身份验证成功。已加载 {0} 个连接。", "تمت المصادقة بنجاح. تم تحميل {0} اتصال.")
        SetText(TranslateID.LoginUsernameResult, "用户名：{0}", "اسم المستخدم: {0}")
        SetText(TranslateID.LoginConnectionsResult, "连接：{0}", "الاتصالات: {0}")
        SetText(TranslateID.AvailableConnections, "可用连接", "الاتصالات المتاحة")
        SetText(TranslateID.MoreInfoPrefix, "更多信息请访问 ", "لمزيد من المعلومات تفضل بزيارة ")
        SetText(TranslateID.UnknownUser, "未知用户", "مستخدم غير معروف")
        SetText(TranslateID.UserNumber, "用户 #{0}", "المستخدم #{0}")
        SetText(TranslateID.NoConnectionData, "没有连接数据", "لا توجد بيانات اتصال")
        SetText(TranslateID.NoDatabase, "无数据库", "لا توجد قاعدة بيانات")
        SetText(TranslateID.Language, "语言", "اللغة")
        ' Only nine keys get a Romanian string, and every other key keeps the English copy in
        ' Romanski. For example, GetText(LanguageX.Romanski, TranslateID.NoDatabase) returns no
        ' database.
        SetRomanian(TranslateID.Username, "Nume de utilizator")
        SetRomanian(TranslateID.Password, "Parolă")
        SetRomanian(TranslateID.SignIn, "Autentificare")
        SetRomanian(TranslateID.SigningIn, "Se autentifică...")
        SetRomanian(TranslateID.EnterUsername, "Introduceți numele de utilizator.")
        SetRomanian(TranslateID.EnterPassword, "Introduceți parola.")
        SetRomanian(TranslateID.AuthenticationFailed, "Autentificarea a eșuat.")
        SetRomanian(TranslateID.AvailableConnections, "Conexiuni disponibile")
        SetRomanian(TranslateID.Language, "Limbă")
    End Sub

    ''' <summary>
    ''' Never returns Nothing: every path yields either stored text or the enum name of key, so
    ''' callers can display the result directly. A Nothing or blank entry is treated the same as an
    ''' absent one.
    ''' </summary>
    Friend Function GetText(language As LanguageX, key As TranslateID) As String
        Dim values As Dictionary(Of LanguageX, String) = Nothing
        ' A TranslateID with no row comes back as its enum member name instead of raising an
        ' error.
        If Not Translations.TryGetValue(key, values) Then
            Return key.ToString()
        End If

        Dim value As String = Nothing
        ' Whitespace-only or Nothing values are skipped, so setting a slot to an empty string
        ' makes that language fall through to Makedonski instead of showing blank text.
        If values.TryGetValue(language, value) AndAlso Not String.IsNullOrWhiteSpace(value) Then
            Return value
        End If

        ' Because Texts fills all fourteen named languages, this branch runs only when the
        ' requested slot is blank or when language is a value outside those members, such as an
        ' integer cast to LanguageX.
        If values.TryGetValue(LanguageX.Makedonski, value) AndAlso Not String.IsNullOrWhiteSpace(value) Then
            Return value
        End If

        ' Reached only if the Makedonski slot is also missing or blank.
        Return key.ToString()
    End Function

    ''' <summary>
    ''' Looks the row up instead of adding one, so a key absent from the initializer is silently
    ''' ignored and no new row is created.
    ''' </summary>
    Private Sub SetText(key As TranslateID, kineski As String, arapski As String)
        Dim values As Dictionary(Of LanguageX, String) = Nothing
        If Translations.TryGetValue(key, values) Then
            ' Indexer assignment replaces the existing entry, where Add would throw on the key
            ' Texts already inserted.
            values(LanguageX.Kineski) = kineski
            values(LanguageX.Arapski) = arapski
        End If
    End Sub

    ''' <summary>
    ''' Follows the same rule as SetText: it changes only existing rows, and only their Romanski
    ''' slot.
    ''' </summary>
    Private Sub SetRomanian(key As TranslateID, value As String)
        Dim values As Dictionary(Of LanguageX, String) = Nothing
        If Translations.TryGetValue(key, values) Then
            values(LanguageX.Romanski) = value
        End If
    End Sub

    ''' <summary>
    ''' Builds one row with an entry for each of the fourteen languages. The initializer never
    ''' passes the optional kineski and arapski parameters, so they default to Nothing and the If
    ''' operator substitutes angliski. Romanski always starts as angliski.
    ''' </summary>
    Private Shared Function Texts(makedonski As String, albanski As String, turski As String, angliski As String, germanski As String, italijanski As String, francuski As String, ruski As String, spanski As String, srpski As String, grcki As String, Optional kineski As String = Nothing, Optional arapski As String = Nothing) As Dictionary(Of LanguageX, String)
        ' The two-argument If returns its first operand when that is not Nothing and otherwise the
        ' second. So a call passing kineski:="X" would keep X, while an omitted argument yields
        ' the English string.
        Return New Dictionary(Of LanguageX, String) From {
            {LanguageX.Makedonski, makedonski},
            {LanguageX.Albanski, albanski},
            {LanguageX.Turski, turski},
            {LanguageX.Angliski, angliski},
            {LanguageX.Germanski, germanski},
            {LanguageX.Italijanski, italijanski},
            {LanguageX.Francuski, francuski},
            {LanguageX.Ruski, ruski},
            {LanguageX.Spanski, spanski},
            {LanguageX.Srpski, srpski},
            {LanguageX.Grcki, grcki},
            {LanguageX.Kineski, If(kineski, angliski)},
            {LanguageX.Arapski, If(arapski, angliski)},
            {LanguageX.Romanski, angliski}
            }
    End Function
End Class
