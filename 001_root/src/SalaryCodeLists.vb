''' <summary>
''' Module members are shared. Each list and set below is a single instance for the whole
''' application, created once when the module is first used. ReadOnly only blocks replacing a field;
''' the lists themselves can still be changed, and any change is seen by every caller.
''' </summary>
Public Module SalaryCodeLists
    ''' <summary>
    ''' Codes here are text, not numbers: "128/0" contains a slash and would fail an integer parse,
    ''' so comparisons must stay string based. The third text is empty in every entry. The code set
    ''' built from this list is NadlezenOrganCodes.
    ''' </summary>
    Public ReadOnly NadlezniOrgani As New List(Of SalaryCodeListEntry) From {
        New SalaryCodeListEntry("001", "Редовни работни часови", ""),
        New SalaryCodeListEntry("120", "АПВ", ""),
        New SalaryCodeListEntry("124", "Недокументирани часови за кои не е пресметан придонес", ""),
        New SalaryCodeListEntry("128/0", "Надоместок за боледување 100%", ""),
        New SalaryCodeListEntry("129", "Надоместок на плата за боледување што го исплатува ФЗО (50% породилно отсуство) и (100% плата од работодавец чл.64 став 2 од ЗРО)", ""),
        New SalaryCodeListEntry("132", "Надоместок на плата поради скратено работно време за нега на хендикепирано дете (Центар за социјална работа)", ""),
        New SalaryCodeListEntry("140", "Надоместок на плата за боледување што го исплатува ФЗОРСМ во висина од 70% до 100%", ""),
        New SalaryCodeListEntry("144", "Придонеси финансирани од Буџет на РСМ (МФ)", ""),
        New SalaryCodeListEntry("145", "Министерство за локална самоуправа - Агенција за неразвиени подрачја (земјоделци)", ""),
        New SalaryCodeListEntry("150", "Осигуреник за кој придонесот е платен со судска пресуда", ""),
        New SalaryCodeListEntry("240", "Субвенционирање на придонес за здравствено осигурување за вработени помлади од 27 години", ""),
        New SalaryCodeListEntry("241", "Субвенционирање на придонес за здравствено осигурување за стечајни работници кои исполнуваат одредени услови", ""),
        New SalaryCodeListEntry("242", "Ослободување од придонеси за лица до 29 години согласно член 98- б од ЗВОСН (АВРСМ)", ""),
        New SalaryCodeListEntry("243", "Ослободување од придонеси и данок на доход за лица до 29 години согласно 98-б од ЗВОСН (АВРСМ)", ""),
        New SalaryCodeListEntry("244", "Придонес за ПИО и ослободување од данок на доход за лице вработено во заштитно друштво кои не се инвалидни лица и инвалиди на трудот", ""),
        New SalaryCodeListEntry("245", "Ослободување од плаќање на данок на доход согласно член 98 од ЗВОСН", ""),
        New SalaryCodeListEntry("247", "Придонес финансиран од МФ за вработени инвалидни лица согласно член 2 став 1 од Законот за вработување на инвалидни лица", ""),
        New SalaryCodeListEntry("250", "Државјанин на РСМ кој врши дејност во странство или е упатен на работа во странство", ""),
        New SalaryCodeListEntry("301", "Лица до 35 години возраст кои се ослободени од плаќање на придонеси и данок на доход", ""),
        New SalaryCodeListEntry("302", "Лица од 35 до 50 години возраст кои се ослободени од плаќање на придонеси", ""),
        New SalaryCodeListEntry("303", "Лица над 50 години возраст кои се ослободени од плаќање на придонеси", ""),
        New SalaryCodeListEntry("304", "Лица над 58 години возраст кои се ослободени од плаќање на придонеси", ""),
        New SalaryCodeListEntry("305", "Лица од ранливи категории кои се ослободени од плаќање на придонеси", ""),
        New SalaryCodeListEntry("306", "Замена на работник кој користи породилно отсуство од 270 дена", ""),
        New SalaryCodeListEntry("307", "Замена на работник кој користи породилно отсуство од 450 дена", ""),
        New SalaryCodeListEntry("311", "Лица до 35 години возраст - МАКЕДОНИЈА ВРАБОТУВА 2", ""),
        New SalaryCodeListEntry("312", "Лица од 35 до 50 години возраст - МАКЕДОНИЈА ВРАБОТУВА 2", ""),
        New SalaryCodeListEntry("313", "Лица над 50 години возраст - МАКЕДОНИЈА ВРАБОТУВА 2", ""),
        New SalaryCodeListEntry("314", "Лица над 58 години возраст - МАКЕДОНИЈА ВРАБОТУВА 2", ""),
        New SalaryCodeListEntry("315", "Лица од ранливи категории - МАКЕДОНИЈА ВРАБОТУВА 2", ""),
        New SalaryCodeListEntry("351", "Обврзник кој има престанок на работен однос во неработен ден (Сабота)", ""),
        New SalaryCodeListEntry("400", "Нов работник", ""),
        New SalaryCodeListEntry("401", "Финансиска помош за минимална плата", ""),
        New SalaryCodeListEntry("402", "Финансиска помош за минимална плата - ТИП 2", ""),
        New SalaryCodeListEntry("404", "Субвенции до 6000 денари", ""),
        New SalaryCodeListEntry("405", "финансиска помош за минимална плата 15229 18000", ""),
        New SalaryCodeListEntry("450", "Обврзник за кој придонесот е платен, но подоцна е одјавен со датум за кој веќе е платен придонесот", ""),
        New SalaryCodeListEntry("500", "Траен налог - Влада", ""),
        New SalaryCodeListEntry("619", "Финансиска поддршка за исплата на плата за 04, 05 и 06/2020", ""),
        New SalaryCodeListEntry("620", "Субвенционирање на 50% придонеси", ""),
        New SalaryCodeListEntry("629", "Финансиска поддршка за исплата на плата за 10, 11 и 12/2020", ""),
        New SalaryCodeListEntry("630", "Субвенционирање на придонеси - МЕДИУМИ", ""),
        New SalaryCodeListEntry("639", "Финансиска поддршка за исплата на плата за 02 и 03/2021", "")
    }

    ''' <summary>
    ''' Entries are not in code order, so anything needing a sorted list must sort it. "999" with
    ''' the text "N/A" is an ordinary entry, so ContainsCode accepts it as a valid municipality code
    ''' like any other.
    ''' </summary>
    Public ReadOnly Opstini As New List(Of SalaryCodeListEntry) From {
        New SalaryCodeListEntry("183", "ЧАИР", ""),
        New SalaryCodeListEntry("178", "ЃОРЧЕ ПЕТРОВ", ""),
        New SalaryCodeListEntry("185", "ГРАД СКОПЈЕ", ""),
        New SalaryCodeListEntry("175", "АЕРОДРОМ", ""),
        New SalaryCodeListEntry("103", "БИТОЛА", ""),
        New SalaryCodeListEntry("152", "ОХРИД", ""),
        New SalaryCodeListEntry("999", "N/A", ""),
        New SalaryCodeListEntry("153", "ПЕТРОВЕЦ", ""),
        New SalaryCodeListEntry("181", "САРАЈ", ""),
        New SalaryCodeListEntry("164", "СОПИШТЕ", ""),
        New SalaryCodeListEntry("167", "СТУДЕНИЧАНИ", ""),
        New SalaryCodeListEntry("173", "ЧУЧЕР - САНДЕВО", ""),
        New SalaryCodeListEntry("184", "ШУТО ОРИЗАРИ", ""),
        New SalaryCodeListEntry("147", "МОГИЛА", ""),
        New SalaryCodeListEntry("149", "НОВАЦИ", ""),
        New SalaryCodeListEntry("122", "ДЕМИР ХИСАР", ""),
        New SalaryCodeListEntry("140", "КРУШЕВО", ""),
        New SalaryCodeListEntry("119", "ДЕБАРЦА", ""),
        New SalaryCodeListEntry("124", "ДОЛНЕНИ", ""),
        New SalaryCodeListEntry("139", "КРИВОГАШТАНИ", ""),
        New SalaryCodeListEntry("160", "РЕСЕН", ""),
        New SalaryCodeListEntry("165", "СТРУГА", ""),
        New SalaryCodeListEntry("110", "ВЕВЧАНИ", ""),
        New SalaryCodeListEntry("114", "ВРАПЧИШТЕ", ""),
        New SalaryCodeListEntry("144", "МАВРОВО И РОСТУША", ""),
        New SalaryCodeListEntry("118", "ДЕБАР", ""),
        New SalaryCodeListEntry("170", "ЦЕНТАР ЖУПА", ""),
        New SalaryCodeListEntry("113", "ВРАНЕШТИЦА", ""),
        New SalaryCodeListEntry("125", "ДРУГОВО", ""),
        New SalaryCodeListEntry("127", "ЗАЈАС", ""),
        New SalaryCodeListEntry("151", "ОСЛОМЕЈ", ""),
        New SalaryCodeListEntry("145", "МАКЕДОНСКИ БРОД", ""),
        New SalaryCodeListEntry("155", "ПЛАСНИЦА", ""),
        New SalaryCodeListEntry("105", "БОГОВИЊЕ", ""),
        New SalaryCodeListEntry("107", "БРВЕНИЦА", ""),
        New SalaryCodeListEntry("126", "ЖЕЛИНО", ""),
        New SalaryCodeListEntry("131", "ЈЕГУНОВЦЕ", ""),
        New SalaryCodeListEntry("168", "ТЕАРЦЕ", ""),
        New SalaryCodeListEntry("169", "ТЕТОВО", ""),
        New SalaryCodeListEntry("116", "ГОСТИВАР", ""),
        New SalaryCodeListEntry("134", "КИЧЕВО", ""),
        New SalaryCodeListEntry("102", "БЕРОВО", ""),
        New SalaryCodeListEntry("154", "ПЕХЧЕВО", ""),
        New SalaryCodeListEntry("112", "ВИНИЦА", ""),
        New SalaryCodeListEntry("120", "ДЕЛЧЕВО", ""),
        New SalaryCodeListEntry("146", "МАКЕДОНСКА КАМЕНИЦА", ""),
        New SalaryCodeListEntry("136", "КОЧАНИ", ""),
        New SalaryCodeListEntry("129", "ЗРНОВЦИ", ""),
        New SalaryCodeListEntry("172", "ЧЕШИНОВО - ОБЛЕШЕВО", ""),
        New SalaryCodeListEntry("137", "КРАТОВО", ""),
        New SalaryCodeListEntry("138", "КРИВА ПАЛАНКА", ""),
        New SalaryCodeListEntry("159", "РАНКОВЦЕ", ""),
        New SalaryCodeListEntry("142", "ЛИПКОВО", ""),
        New SalaryCodeListEntry("162", "СТАРО НАГОРИЧАНЕ", ""),
        New SalaryCodeListEntry("157", "ПРОБИШТИП", ""),
        New SalaryCodeListEntry("158", "РАДОВИШ", ""),
        New SalaryCodeListEntry("135", "КОНЧЕ", ""),
        New SalaryCodeListEntry("163", "СВЕТИ НИКОЛЕ", ""),
        New SalaryCodeListEntry("143", "ЛОЗОВО", ""),
        New SalaryCodeListEntry("106", "БОСИЛОВО", ""),
        New SalaryCodeListEntry("109", "ВАСИЛЕВО", ""),
        New SalaryCodeListEntry("150", "НОВО СЕЛО", ""),
        New SalaryCodeListEntry("133", "КАРБИНЦИ", ""),
        New SalaryCodeListEntry("174", "ШТИП", ""),
        New SalaryCodeListEntry("141", "КУМАНОВО", ""),
        New SalaryCodeListEntry("166", "СТРУМИЦА", ""),
        New SalaryCodeListEntry("108", "ВАЛАНДОВО", ""),
        New SalaryCodeListEntry("117", "ГРАДСКО", ""),
        New SalaryCodeListEntry("171", "ЧАШКА", ""),
        New SalaryCodeListEntry("104", "БОГДАНЦИ", ""),
        New SalaryCodeListEntry("123", "ДОЈРАН", ""),
        New SalaryCodeListEntry("161", "РОСОМАН", ""),
        New SalaryCodeListEntry("148", "НЕГОТИНО", ""),
        New SalaryCodeListEntry("121", "ДЕМИР КАПИЈА", ""),
        New SalaryCodeListEntry("132", "КАВАДАРЦИ", ""),
        New SalaryCodeListEntry("111", "ВЕЛЕС", ""),
        New SalaryCodeListEntry("115", "ГЕВГЕЛИЈА", ""),
        New SalaryCodeListEntry("101", "АРАЧИНОВО", ""),
        New SalaryCodeListEntry("128", "ЗЕЛЕНИКОВО", ""),
        New SalaryCodeListEntry("130", "ИЛИНДЕН", ""),
        New SalaryCodeListEntry("180", "КИСЕЛА ВОДА", ""),
        New SalaryCodeListEntry("156", "ПРИЛЕП", ""),
        New SalaryCodeListEntry("176", "БУТЕЛ", ""),
        New SalaryCodeListEntry("177", "ГАЗИ БАБА", ""),
        New SalaryCodeListEntry("179", "КАРПОШ", ""),
        New SalaryCodeListEntry("182", "ЦЕНТАР", "")
    }

    ''' <summary>
    ''' Codes are three digits with leading zeros, such as "001" and "009", and must be kept as
    ''' text. The third text is empty in every entry.
    ''' </summary>
    Public ReadOnly Osloboduvanja As New List(Of SalaryCodeListEntry) From {
        New SalaryCodeListEntry("001", "Самостоен вршител ослободен од плаќање на придонес за вработување", ""),
        New SalaryCodeListEntry("002", "Лица со договори за конвенции", ""),
        New SalaryCodeListEntry("003", "Осигуреник - пензионер со средно образование", ""),
        New SalaryCodeListEntry("004", "Осигуреник - пензионер со високо образование образование", ""),
        New SalaryCodeListEntry("009", "Нерезиденти кои не се обврзани да плаќаат придонеси", ""),
        New SalaryCodeListEntry("015", "Лица кои работат во странство ослободени од ДЛД/ПДД", ""),
        New SalaryCodeListEntry("017", "Амбасади и претставништва кои не пресметуваат ДЛД преку МПИН", ""),
        New SalaryCodeListEntry("034", "Лица за кои не се плаќаат придонеси согласно Меѓународни договори за социјално осигурување", ""),
        New SalaryCodeListEntry("050", "Вработено лице кај самостоен вршител на дејност", ""),
        New SalaryCodeListEntry("060", "Самостоен вршител кој започнал со дејност во 2009", "")
    }

    ''' <summary>
    ''' Codes are four digits. The list is not sorted by code. The entries "5000" and "5001" are
    ''' valid codes in the same way as the rest, so membership in PlaviKartoniCodes does not mean
    ''' the code names a place.
    ''' </summary>
    Public ReadOnly PlaviKartoni As New List(Of SalaryCodeListEntry) From {
        New SalaryCodeListEntry("4032", "Кратово", ""),
        New SalaryCodeListEntry("4081", "Штип", ""),
        New SalaryCodeListEntry("4031", "Куманово", ""),
        New SalaryCodeListEntry("4087", "Пробиштип", ""),
        New SalaryCodeListEntry("4041", "Охрид", ""),
        New SalaryCodeListEntry("4043", "Дебар", ""),
        New SalaryCodeListEntry("4053", "Македонски Брод", ""),
        New SalaryCodeListEntry("4021", "Гостивар", ""),
        New SalaryCodeListEntry("4086", "Виница", ""),
        New SalaryCodeListEntry("4042", "Кичево", ""),
        New SalaryCodeListEntry("4071", "Велес", ""),
        New SalaryCodeListEntry("4084", "Кочани", ""),
        New SalaryCodeListEntry("4033", "Крива Паланка", ""),
        New SalaryCodeListEntry("4073", "Гевгелија", ""),
        New SalaryCodeListEntry("4075", "Неготино", ""),
        New SalaryCodeListEntry("4011", "Битола", ""),
        New SalaryCodeListEntry("4012", "Демир Хисар", ""),
        New SalaryCodeListEntry("4082", "Берово", ""),
        New SalaryCodeListEntry("4044", "Струга", ""),
        New SalaryCodeListEntry("4052", "Крушево", ""),
        New SalaryCodeListEntry("4074", "Валандово", ""),
        New SalaryCodeListEntry("4072", "Кавадарци", ""),
        New SalaryCodeListEntry("4088", "Радовиш", ""),
        New SalaryCodeListEntry("4089", "Свети Николе", ""),
        New SalaryCodeListEntry("4051", "Прилеп", ""),
        New SalaryCodeListEntry("4085", "Делчево", ""),
        New SalaryCodeListEntry("4013", "Ресен", ""),
        New SalaryCodeListEntry("4022", "Тетово", ""),
        New SalaryCodeListEntry("4061", "Скопје", ""),
        New SalaryCodeListEntry("4083", "Струмица", ""),
        New SalaryCodeListEntry("5000", "Финансиска поддршка 1", ""),
        New SalaryCodeListEntry("5001", "Финансиска поддршка 2", "")
    }

    ''' <summary>
    ''' Some descriptions repeat under different codes: "012" and "053" share a text, as do "037"
    ''' and "098". The code is the only key, and a lookup by description can return more than one
    ''' entry. Codes such as "001" and "124" also exist in other lists with a different meaning, so
    ''' membership must be checked against RabotniCasoviCodes specifically.
    ''' </summary>
    Public ReadOnly RabotniCasovi As New List(Of SalaryCodeListEntry) From {
        New SalaryCodeListEntry("001", "Редовни работни часови", ""),
        New SalaryCodeListEntry("002", "Редовност", ""),
        New SalaryCodeListEntry("003", "Ноќна работа", ""),
        New SalaryCodeListEntry("004", "Турнус", ""),
        New SalaryCodeListEntry("005", "Прекувремена работа", ""),
        New SalaryCodeListEntry("006", "Висок ризик", ""),
        New SalaryCodeListEntry("007", "Работа на државен празник", ""),
        New SalaryCodeListEntry("008", "Неделен одмор", ""),
        New SalaryCodeListEntry("009", "Годишен одмор", ""),
        New SalaryCodeListEntry("010", "Државен празник", ""),
        New SalaryCodeListEntry("011", "Стручно усовршување", ""),
        New SalaryCodeListEntry("012", "Платено отсуство", ""),
        New SalaryCodeListEntry("013", "Работа во други РО", ""),
        New SalaryCodeListEntry("014", "Крводарителство", ""),
        New SalaryCodeListEntry("015", "Одработени денови", ""),
        New SalaryCodeListEntry("021", "Суспензија", ""),
        New SalaryCodeListEntry("023", "Неплатено отсуство", ""),
        New SalaryCodeListEntry("025", "Скратена работа", ""),
        New SalaryCodeListEntry("026", "Додаток за функција", ""),
        New SalaryCodeListEntry("027", "Дополнителни бодови", ""),
        New SalaryCodeListEntry("028", "Провизија", ""),
        New SalaryCodeListEntry("029", "Храна", ""),
        New SalaryCodeListEntry("030", "Превоз", ""),
        New SalaryCodeListEntry("031", "Дежурство во работен ден - функција", ""),
        New SalaryCodeListEntry("032", "Дежурство во неработен ден - функција", ""),
        New SalaryCodeListEntry("033", "Одвоен живот", ""),
        New SalaryCodeListEntry("034", "Награда - износ", ""),
        New SalaryCodeListEntry("035", "Хонорар", ""),
        New SalaryCodeListEntry("037", "Минат труд", ""),
        New SalaryCodeListEntry("038", "Дежурство во работен ден - работници", ""),
        New SalaryCodeListEntry("039", "Дежурство во неработен ден - работници", ""),
        New SalaryCodeListEntry("040", "Дежурство 100", ""),
        New SalaryCodeListEntry("041", "Дежурство во неработен ден - државни службеници", ""),
        New SalaryCodeListEntry("042", "Храна и превоз", ""),
        New SalaryCodeListEntry("043", "Храна и превоз - не важи", ""),
        New SalaryCodeListEntry("044", "Работа во недела", ""),
        New SalaryCodeListEntry("045", "Државен празник - ноќна работа", ""),
        New SalaryCodeListEntry("046", "Работа во неработен ден 50%", ""),
        New SalaryCodeListEntry("047", "Работа во неработен ден - ноќна 185%", ""),
        New SalaryCodeListEntry("048", "Прекувремена работа - ноќна 170%", ""),
        New SalaryCodeListEntry("049", "Прекувремена работа - празник 185%", ""),
        New SalaryCodeListEntry("050", "Прекувремена работа во неработен ден 185%", ""),
        New SalaryCodeListEntry("051", "Прекувремена работа во празник 120%", ""),
        New SalaryCodeListEntry("052", "Прекувремена ноќна работа во неработен ден 120%", ""),
        New SalaryCodeListEntry("053", "Платено отсуство", ""),
        New SalaryCodeListEntry("054", "Разлика за помала плата", ""),
        New SalaryCodeListEntry("055", "Казна", ""),
        New SalaryCodeListEntry("056", "Награда - процент", ""),
        New SalaryCodeListEntry("057", "Принуден одмор", ""),
        New SalaryCodeListEntry("058", "Суспензија 50%", ""),
        New SalaryCodeListEntry("059", "Награда за 2014 година по одлука на одбор", ""),
        New SalaryCodeListEntry("060", "Разлика поради повеќе исплатена плата во претходен месец", ""),
        New SalaryCodeListEntry("061", "Награда", ""),
        New SalaryCodeListEntry("062", "Бонус за успешност", ""),
        New SalaryCodeListEntry("098", "Минат труд", ""),
        New SalaryCodeListEntry("099", "Бонус на плата", ""),
        New SalaryCodeListEntry("100", "Работни часови во смена", ""),
        New SalaryCodeListEntry("122", "Часови за кои обврзникот за плаќање во текот на траењето на работата ги поминал во истражен затвор до 30 дена или на издржување казна затвор до 30 дена", ""),
        New SalaryCodeListEntry("124", "Недокументирани часови за кои не се пресметани придонеси и данок на доход", ""),
        New SalaryCodeListEntry("246", "Ослободување од ПДД/ДЛД ТИРЗ", "")
    }

    ''' <summary>
    ''' These codes are single digits with no zero padding, unlike the three-digit lists. Because
    ''' matching is by text, "01" is rejected and only "1" to "8" pass.
    ''' </summary>
    Public ReadOnly SifriDvizenje As New List(Of SalaryCodeListEntry) From {
        New SalaryCodeListEntry("1", "Редовен работен однос", ""),
        New SalaryCodeListEntry("2", "Датум на престанок на вработување", ""),
        New SalaryCodeListEntry("3", "Период на бенефициран стаж", ""),
        New SalaryCodeListEntry("4", "Датум на почеток на вработување", ""),
        New SalaryCodeListEntry("5", "Плата по остварување и по норма", ""),
        New SalaryCodeListEntry("6", "Период на почеток и престанок на работен однос", ""),
        New SalaryCodeListEntry("7", "Период на боледување", ""),
        New SalaryCodeListEntry("8", "Период ефективна работа", "")
    }

    ''' <summary>
    ''' No code set is built from this list below, so ContainsCode cannot validate these codes
    ''' without a set made for it. Codes "129" and "132" also appear in NadlezniOrgani with similar
    ''' texts, but the two lists and their checks are separate.
    ''' </summary>
    Public ReadOnly VidNadomestoci As New List(Of SalaryCodeListEntry) From {
        New SalaryCodeListEntry("020", "ШТРАЈК", ""),
        New SalaryCodeListEntry("022", "ПОРОДИЛНО ОТСУСТВО", ""),
        New SalaryCodeListEntry("024", "БОЛЕДУВАЊЕ НАД 30 ДЕН", ""),
        New SalaryCodeListEntry("125", "Надоместок за боледување - 70%", ""),
        New SalaryCodeListEntry("126", "Надоместок за боледување - 80%", ""),
        New SalaryCodeListEntry("127", "Надоместок за боледување - 90%", ""),
        New SalaryCodeListEntry("128", "Надоместок за боледување - 100%", ""),
        New SalaryCodeListEntry("129", "Надоместок на плата за боледување што го исплатува ФЗО - (50% породилно отсуство) и (100% плата од работодавец чл. 64 став 2 од ЗРО)", ""),
        New SalaryCodeListEntry("130", "Надоместок на плата поради скратено работно време 100%", ""),
        New SalaryCodeListEntry("131", "Надоместок на плата поради скратено работно време 85%", ""),
        New SalaryCodeListEntry("132", "надоместок на плата поради скратено работно време за нега на хендикепирано дете ( Центар за социјална работа)", ""),
        New SalaryCodeListEntry("133", "Надоместок на плата поради помала плата на друго работно место", ""),
        New SalaryCodeListEntry("134", "Надоместок на плата од денот на настанување на инвалидноста до распоредување или вработување на друга соодветна работа 100%", ""),
        New SalaryCodeListEntry("135", "Надоместок на плата од денот на настанување на инвалидноста до распоредување или вработување на друга соодветна работа 80%", ""),
        New SalaryCodeListEntry("136", "Надоместок на плата од денот на настанување на инвалидноста до распоредување или вработување на друга соодветна работа 70%", ""),
        New SalaryCodeListEntry("137", "Надоместок на плата од денот на настанување на инвалидноста до распоредување или вработување на друга соодветна работа 50%", ""),
        New SalaryCodeListEntry("138", "Надомест на невработеност за време на првата година на невработеност до вработување или пензионирање, надомест во висина 50%", ""),
        New SalaryCodeListEntry("139", "Надомест на невработеност за време на првата година на невработеност до вработување или пензионирање, надомест во висина 40%", ""),
        New SalaryCodeListEntry("380", "Нов вработен", "")
    }

    ''' <summary>
    ''' This is the largest list. The third text is not uniform: it may be English, Latin-script
    ''' Macedonian, a repeat of the Cyrillic text, or just the code. It is also not unique, since
    ''' "162" and "163" share one. Code is the only reliable key. Entries are in no particular code
    ''' order.
    ''' </summary>
    Public ReadOnly VidObvrski As New List(Of SalaryCodeListEntry) From {
        New SalaryCodeListEntry("101", "Плата и придонес за соодветен месец", "Adjustment to wage and contribution"),
        New SalaryCodeListEntry("102", "Исплата по основ на деловна успешност", "Audited wage and contribution"),
        New SalaryCodeListEntry("103", "Исправка на податоци", "Acontation or advanced payment for working period"),
        New SalaryCodeListEntry("108", "Службена пресметка по контрола", "Final declared MPPP for working period, summarizing previous acontation documents"),
        New SalaryCodeListEntry("100", "Плата и придонес за аконтација на плата", "Employed workers without contracts"),
        New SalaryCodeListEntry("333", "Конечна пресметка, доставена по претходни аконтативни пресметки", "Court Decision"),
        New SalaryCodeListEntry("222", "Придонес за лица вон работен однос", "Disability monetary allowances for wage and contribution"),
        New SalaryCodeListEntry("109", "Судска одлука", "Additional Declaration of Contributions"),
        New SalaryCodeListEntry("105", "Надоместок на плата и придонес за инвалидитет", "Base benefit for contribution calculation (sickness-HIF)"),
        New SalaryCodeListEntry("888", "Дополнителана декларација на придонеси", "Monetary allowance for unemployment"),
        New SalaryCodeListEntry("104", "Надоместок на плата и придонес,пресметан и исплатен од Фонд за здраствено осигурување", "Social Welfare Monetary allowance"),
        New SalaryCodeListEntry("106", "Надоместок од Агенција за вработување", "106"),
        New SalaryCodeListEntry("107", "Надоместок од Центри за социјална заштита", "107"),
        New SalaryCodeListEntry("203", "Исправка за вработени без договор", "Adjustments for Employed workers without contracts"),
        New SalaryCodeListEntry("129", "Стари долгови, специјални случаи", "Old debts (special cases)"),
        New SalaryCodeListEntry("131", "Стари долгови, камата на задоцнето плаќање", "Old debts(late payment interests)"),
        New SalaryCodeListEntry("132", "Стари долгови, камата на задоцнето плаќање и минимум (доплата до минимум)", "Old debts (late payment interests and minimum)"),
        New SalaryCodeListEntry("130", "Стари долгови, рата", "Old debts - Installments"),
        New SalaryCodeListEntry("117", "Поврат на средства - барања и жалби", "Povrat na sredstva - Baranja, Zalbi"),
        New SalaryCodeListEntry("118", "Поврат на средства - Погрешна распределба", "Povrat na sredstva - Pogresna raspredelba"),
        New SalaryCodeListEntry("119", "Поврат на средства - Задоцнето поднесување М2/М1", "Povrat na sredstva - zadocneto podnesuvanje M2/M1"),
        New SalaryCodeListEntry("209", "Судски решенија - интерно во ПИОМ", "Sudski resenija - interno vo PIOM"),
        New SalaryCodeListEntry("309", "Исклучоци или негативен поврат - интерно во ПИОМ", "Isklucoci ili negativen povrat - interno vo PIOM"),
        New SalaryCodeListEntry("120", "Неприфатен поврат - враќање во ППФ на средствата, преку распределба", "Ne prifaten povrat - vrakjanje vo PPF na sredstvata, preku raspredelba"),
        New SalaryCodeListEntry("121", "Враќање од ППФ на средствата, преку распределба, погрешен прв месец", "Враќање од ППФ на средствата, преку распределба, погрешен прв месец"),
        New SalaryCodeListEntry("408", "Само здравство со конвенции", "Only heath with conventions"),
        New SalaryCodeListEntry("407", "Стари долгови", "ФЗО"),
        New SalaryCodeListEntry("406", "Само придонес здравство", "Samo pridones zdravstvo"),
        New SalaryCodeListEntry("405", "Стари долгови", "АВРМ"),
        New SalaryCodeListEntry("404", "дополнително пријавување само здравство", "Additional adjusment only for health"),
        New SalaryCodeListEntry("403", "Доплата само за здравств", "Adjustments ONLY Health"),
        New SalaryCodeListEntry("402", "судска одлука само за здравство", "Court decision (only health)"),
        New SalaryCodeListEntry("409", "Судска одлука само за здравство", "Court decisions ONLY Health"),
        New SalaryCodeListEntry("210", "уплата по изгубено право од член 98", "article 98"),
        New SalaryCodeListEntry("204", "Дополнителни доплати само за здравство(за локална самоуправа)", "Additional declarations ONLY Health"),
        New SalaryCodeListEntry("500", "Стар долг само за ПИОМ", "Стар долг само за ПИОМ"),
        New SalaryCodeListEntry("134", "Стари долгови, судски одлуки извршители", "Old debts - Court decisions"),
        New SalaryCodeListEntry("520", "ФПИОМ за БУСО РУСО", "ФПИОМ за БУСО РУСО"),
        New SalaryCodeListEntry("521", "ФЗО за Решенија", "ФЗО за Решенија"),
        New SalaryCodeListEntry("522", "Агенција за вработување за Решенија", "АВРМ за Решенија"),
        New SalaryCodeListEntry("114", "исплата на боледување 50%", "исплата на боледување 50%"),
        New SalaryCodeListEntry("214", "дополнителна исплата на боледување 50%", "дополнителна исплата на боледување 50%"),
        New SalaryCodeListEntry("314", "корекција на исплетено боледување 50%", "корекција на исплетено боледување 50%"),
        New SalaryCodeListEntry("777", "Агенција за вработување обуки", "АВРМ обуки"),
        New SalaryCodeListEntry("778", "Агенција за вработување обуки децентрализирано", "АВРМ обуки децентрализирано"),
        New SalaryCodeListEntry("889", "Придонес за ПИО по решение", "Придонес за ПИО по решение"),
        New SalaryCodeListEntry("123", "Плата по член 121 од ЗРО", "Плата по член 121 од ЗРО"),
        New SalaryCodeListEntry("601", "Придонеси и ПДД во стечајна постапка наменска сметка", "Придонеси и ПДД во стечајна постапка наменска сметка"),
        New SalaryCodeListEntry("164", "Траен влог Придонес за ПИО", "Traen vlog - vlada -pridones za PIOM"),
        New SalaryCodeListEntry("720", "Придонес за ПИО за Управители", "Придонес за ПИО за Управители"),
        New SalaryCodeListEntry("721", "Придонес за здравство за Управители", "Придонес за здравство за Управители"),
        New SalaryCodeListEntry("223", "Исправка за дополнителна работа", "Исправка за дополнителна работа"),
        New SalaryCodeListEntry("201", "Надоместок од авторски договор/договор на дело - правни лица", "Надоместок од авторски договор/договор на дело - ПЛ"),
        New SalaryCodeListEntry("401", "Надоместок од авторски договор/договор на дело - ФПИОМ", "Надоместок од авторски договор/договор на дело - ФПИОМ"),
        New SalaryCodeListEntry("443", "Исправка АПВ", "Исправка АПВ"),
        New SalaryCodeListEntry("444", "Конечна пресметка, доставена по претходни аконтативни пресметки за АПВ", "Конечна пресметка, доставена по претходни аконтативни пресметки за АПВ"),
        New SalaryCodeListEntry("900", "Аванс кај АПВ кој користи лично ослободување и има податок каде е отстапено лицето", "Аванс кај АПВ кој користи лично ослободување и има податок каде е отстапено лицето"),
        New SalaryCodeListEntry("213", "Исправка за договори кај правно лице", "Исправка за договори кај правно лице"),
        New SalaryCodeListEntry("413", "Исправка за договори кај ФПИОМ", "Исправка за договори кај ФПИОМ"),
        New SalaryCodeListEntry("501", "Авторски договор/договор на дело - ФПИОМ - камата", "Авторски договор/договор на дело - ФПИОМ - камата"),
        New SalaryCodeListEntry("513", "Исправка за договори кај ФПИОМ - камата", "Исправка за договори кај ФПИОМ - камата"),
        New SalaryCodeListEntry("534", "корекција на придонес за здравство", "корекција на придонес за здравство"),
        New SalaryCodeListEntry("434", "Корекција на придонес за здравство за паричен надомест за невработеност", "Корекција на придонес за здравство за паричен надомест за невработеност"),
        New SalaryCodeListEntry("191", "Придонес за ПИО по судска пресуда", "Придонес за ПИО по судска пресуда"),
        New SalaryCodeListEntry("195", "Придонес за ПИО и ПДД/ДЛД по судска пресуда", "Придонес за ПИО и ПДД по судска пресуда"),
        New SalaryCodeListEntry("192", "Придонес за здравство по судска пресуда", "Придонес за здравство по судска пресуда"),
        New SalaryCodeListEntry("600", "аконтативно плаќање за работниот период за автоматско враќање", "аконтативно плаќање за работниот период за автоматско враќање"),
        New SalaryCodeListEntry("514", "Само здравство", "Само здравство"),
        New SalaryCodeListEntry("414", "Придонес за здравство за паричен надомест за невработеност", "Придонес за здравство за паричен надомест за невработеност"),
        New SalaryCodeListEntry("193", "Придонес за вработување по судска пресуда", "Придонес за АВРМ по судска пресуда"),
        New SalaryCodeListEntry("634", "корекција на придонес за здравство за друга категорија", "корекција на придонес за здравство за друга категорија"),
        New SalaryCodeListEntry("614", "само здравство за друга категорија", "само здравство за друга категорија"),
        New SalaryCodeListEntry("484", "дополнително пријавување на придонес за здравство за паричен надомест за невработеност", "дополнително пријавување на придонес за здравство за паричен надомест за невработеност"),
        New SalaryCodeListEntry("194", "ПДД/ДЛД по судска пресуда", "ПДД по судска пресуда"),
        New SalaryCodeListEntry("584", "дополнително пријавување на придонес само за здравство", "дополнително пријавување на придонес само за здравство"),
        New SalaryCodeListEntry("684", "дополнително пријавување на придонес за здравство за друга категорија", "дополнително пријавување на придонес за здравство за друга категорија"),
        New SalaryCodeListEntry("243", "Исправка јавни работи", "Исправка јавни работи"),
        New SalaryCodeListEntry("133", "Прилагодување за поврат извршен врз основа на платени две 101-ци", "Прилагодување за поврат извршен врз основа на платени две 101-ци"),
        New SalaryCodeListEntry("488", "Член 14 став 14 -2 децентрализирано", "Член 14 став 14 -2 децентрализирано"),
        New SalaryCodeListEntry("523", "исправка ПИО за земјоделец, свештено лице и продолжено", "исправка ПИО за земјоделец, свештено лице и продолжено"),
        New SalaryCodeListEntry("160", "Владино финансирање - инвалидизирани лица придонес за пензиско", "Goverment funding 1"),
        New SalaryCodeListEntry("161", "Владино финансирање - инвалидизирани лица придонес за здравство", "Goverment funding 2"),
        New SalaryCodeListEntry("163", "Владино финансирање - даночни политики", "Goverment funding 3"),
        New SalaryCodeListEntry("162", "Владино финансирање - инвалидизирани лица придонес за вработување", "Goverment funding 3"),
        New SalaryCodeListEntry("242", "Јавни работи", "Јавни работи"),
        New SalaryCodeListEntry("883", "Исправка на придонес за ПИО по решение", "Исправка на придонес за ПИО по решение"),
        New SalaryCodeListEntry("779", "Агенција за вработување обуки без нето", "АВРМ обуки без нето"),
        New SalaryCodeListEntry("620", "ФПИО за индивидувални земјоделци и НСЗС за плодоуживатели", "ФПИОМ за ИЗ и НСЗС за плодоуживатели"),
        New SalaryCodeListEntry("621", "ФЗО за индивидувални земјоделци и НСЗС за плодоуживатели", "ФЗО за ИЗ и НСЗС за плодоуживатели"),
        New SalaryCodeListEntry("603", "Извршители разлика на плата", "Извршители разлика на плата"),
        New SalaryCodeListEntry("609", "Извршители", "Извршители"),
        New SalaryCodeListEntry("506", "придонес за здравство за невработени со изјава", "придонес за здравство за невработени со изјава"),
        New SalaryCodeListEntry("803", "сторнирање на дополнително пријавување на придонеси", "сторнирање на дополнително пријавување на придонеси"),
        New SalaryCodeListEntry("820", "Паричен надоместок за Управители", "Паричен надоместок за Управители"),
        New SalaryCodeListEntry("821", "Исправка на Паричен надоместок за Управители", "Исправка на Паричен надоместок за Управители"),
        New SalaryCodeListEntry("555", "Збирна конечна пресметка за Агенции за привремени вработувања", "Zbirna konecna presmetka za APV"),
        New SalaryCodeListEntry("553", "Исправка АПВ за 555", "553"),
        New SalaryCodeListEntry("454", "COV19 Придонес за здравство за паричен надомест за невработеност", "Придонес за здравство за паричен надомест за невработеност"),
        New SalaryCodeListEntry("464", "COV19 дополнително пријавување на придонес за здравство за паричен надомест за невработеност", "дополнително пријавување на придонес за здравство за паричен надомест за невработеност"),
        New SalaryCodeListEntry("167", "Субвенции на придонеси за медиуми", "cov19 100% PRIDONESI MEDIUMI"),
        New SalaryCodeListEntry("301", "Надоместок од авторски договор/договор на дело - ПЛ со замена", "Надоместок од авторски договор/договор на дело - ПЛ со замена"),
        New SalaryCodeListEntry("700", "Конечна АПВ со податок каде е отстапено лицето", "Конечна АПВ со податок каде е отстапено лицето"),
        New SalaryCodeListEntry("787", "Агенција за вработување обуки со ПДД", "АВРМ обуки со ПДД"),
        New SalaryCodeListEntry("788", "Агенција за вработувањеобуки со ПДД децентрализирано", "АВРМ обуки со ПДД децентрализирано"),
        New SalaryCodeListEntry("399", "ИСПЛАТА НА НАДОМЕСТ ЗА ПРАКТИКАНТИ", "ИСПЛАТА НА НАДОМЕСТ ЗА ПРАКТИКАНТИ"),
        New SalaryCodeListEntry("393", "ИСПРАВКА НА ИСПЛАТА НА НАДОМЕСТ ЗА ПРАКТИКАНТИ", "ИСПРАВКА НА ИСПЛАТА НА НАДОМЕСТ ЗА ПРАКТИКАНТИ"),
        New SalaryCodeListEntry("166", "Субвенции на 50% придонеси согласно Уредба", "cov19 50% PRIDONESI"),
        New SalaryCodeListEntry("300", "Исплата по авансна распределба од Стечаен управник", "Исплата по авансна распределба од Стечаен управник"),
        New SalaryCodeListEntry("313", "Исплата по конечан распределба од Стечаен управник", "Исплата по конечан распределба од Стечаен управник"),
        New SalaryCodeListEntry("323", "Крајна конечна пресметка од Стечаен управник", "Крајна конечна пресметка од Стечаен управник"),
        New SalaryCodeListEntry("200", "Пресметка од УЈП по делумна присилна наплата", "Пресметка од УЈП по делумна присилна наплата"),
        New SalaryCodeListEntry("212", "Пресметка од УЈП по целосна присилна наплата", "Пресметка од УЈП по целосна присилна наплата"),
        New SalaryCodeListEntry("503", "Исправка на плата по судска пресуда од извршител", "Исправка на плата по судска пресуда од извршител"),
        New SalaryCodeListEntry("509", "Плата по судска пресуда од извршител", "Плата по судска пресуда од извршител"),
        New SalaryCodeListEntry("709", "Придонес за ПИО по судска пресуда 110", "Судски пресуди поднесени од ПИОМ"),
        New SalaryCodeListEntry("719", "sluzbena deklaracija Обврзник по судска за рефундирање на придонеси", "Обврзник кој плаќа по судска за рефундирани придонеси"),
        New SalaryCodeListEntry("813", "Корекција на ПИОМ по службена должност", "Корекција на ПИОМ по службена должност"),
        New SalaryCodeListEntry("165", "Субвенции на придонеси заради зголемување на плата", "subvencii 601 6000"),
        New SalaryCodeListEntry("703", "Исправка на исплата за деловна успешност", "Исправка на исплата за деловна успешност"),
        New SalaryCodeListEntry("530", "ФПИОМ ДОПЛАТА СТАЖ", "ФПИОМ ДОПЛАТА СТАЖ"),
        New SalaryCodeListEntry("505", "Разлика на плата од извршители", "Разлика на плата од извршители"),
        New SalaryCodeListEntry("424", "Придонес за здравство за странски студенти", "Придонес за здравство за странски студенти"),
        New SalaryCodeListEntry("425", "Придонес за здравство за странски студенти-децентрализирано", "Придонес за здравство за странски студенти-децентрализирано")
    }

    ''' <summary>
    ''' Descriptions and third texts repeat under different codes: "310" and "320" have identical
    ''' texts, and "117", "127", "128" and "137" all carry "PDIF". These are still distinct valid
    ''' codes, and each must be stored and checked by code, not by text.
    ''' </summary>
    Public ReadOnly VidObvrznici As New List(Of SalaryCodeListEntry) From {
        New SalaryCodeListEntry("110", "Работодавач, правно лице", "Employer, Legal entity"),
        New SalaryCodeListEntry("111", "Самостоен вршител - интелектуална дејност", "Individual persons, no specific income, artesanals, work for physical entities"),
        New SalaryCodeListEntry("112", "Самостоен вршител - економска дејност", "Self employed with formal accounting"),
        New SalaryCodeListEntry("113", "Самостојни вршители - паушал", "Self employed with NO formal accounting"),
        New SalaryCodeListEntry("114", "Индивидуални земјоделци", "Individual Farmers"),
        New SalaryCodeListEntry("115", "Обврзник во продолжено осигурување", "Extended Insurance resolution"),
        New SalaryCodeListEntry("116", "Вработен во странство ако не се задолзително осигурани кај странски носител.", "Contributor employed in Foreign entity"),
        New SalaryCodeListEntry("117", "Фонд за пензиско и инвалидско осигурување", "PDIF"),
        New SalaryCodeListEntry("118", "Фонд за здравствено осигурување", "Health Institution"),
        New SalaryCodeListEntry("119", "Министерство за локална самоуправа", "Ministry or Local Government"),
        New SalaryCodeListEntry("120", "Агенција за вработување", "Employment Bureau"),
        New SalaryCodeListEntry("121", "Министерство за труд и социјална политика", "Social Welfare"),
        New SalaryCodeListEntry("122", "Работодавач во стечајна постапка", "Employer in Bankrupcy process"),
        New SalaryCodeListEntry("123", "Работодавач во ликвидација", "Employer in Liquidation"),
        New SalaryCodeListEntry("124", "Работодавач во реорганизација", "Employer in Rehabilitation"),
        New SalaryCodeListEntry("127", "Фонд за пензиско и инвалидско осигурување - правни лица", "PDIF"),
        New SalaryCodeListEntry("128", "Фонд за пензиско и инвалидско осигурување - самостојни вршители", "PDIF"),
        New SalaryCodeListEntry("130", "Министерство за Здравство", "Министерство за Здравство"),
        New SalaryCodeListEntry("137", "Фонд за пензиско и инвалидско осигурување за докуп на стаж", "PDIF"),
        New SalaryCodeListEntry("140", "Странци резиденти", "Странци резиденти во Македонија"),
        New SalaryCodeListEntry("141", "Доброволни осигуреници само здравсрво (договор на дело)", "Доброволни осигуреници само здравсрво (договор на дело)"),
        New SalaryCodeListEntry("142", "Министерство за правда за затвореници", "Министерство за правда за затвореници"),
        New SalaryCodeListEntry("144", "Министерство за труд и социјална политика за бегалци и азиланти", "Министерство за труд и социјална политика за бегалци и азиланти"),
        New SalaryCodeListEntry("145", "Граѓани кои може да станат обврзници за ЗО", "Граѓани кои не се дефинирани како обврзници во став 1 член10 , а може да станат обврзници за ЗО"),
        New SalaryCodeListEntry("146", "Министерство за труд и социјална политика за учесници во НОБ", "Министерство за труд и социјална политика за учесници во НОБ"),
        New SalaryCodeListEntry("147", "Припадник на монашки и други верски редови", "Припадник на монашки и други верски редови"),
        New SalaryCodeListEntry("148", "Државјанин на РСМ кој прима странска пензија", "Државјанин на РМ кој прима странска пензија додека престојува во РМ"),
        New SalaryCodeListEntry("149", "Странец кој се наоѓа на школување или стручно усовршување", "Странец кој се наоѓа на школување или стручно усовршување во РМ"),
        New SalaryCodeListEntry("150", "Општина", "Ministerstvo za lokalna uprav"),
        New SalaryCodeListEntry("160", "Управа за Јавни приходи", "Управа за Јавни приходи"),
        New SalaryCodeListEntry("170", "Управители, членови на управен и надзорен одбор", "Управители, членови на управен и надзорен одбор"),
        New SalaryCodeListEntry("177", "Управа за јавни приходи судски пресуди за ПИО", "ПИОМ за судски пресуди"),
        New SalaryCodeListEntry("178", "рРаботодавач кој плаќа по судска пресуда за ПИО", "Обврзник кој плаќа по судска"),
        New SalaryCodeListEntry("180", "Исплатувач за Управители, членови на управен и надзорен одбор", "Исплатувач за Управители, членови на управен и надзорен одбор"),
        New SalaryCodeListEntry("210", "Исплатувач по договор, правно лице", "Исплатувач по договор, правно лице"),
        New SalaryCodeListEntry("217", "Исплатувач по договор, Фонд за пензиско и инвалидско осигурување", "Исплатувач по договор, ФПИОМ"),
        New SalaryCodeListEntry("310", "Извршител по судска пресуда", "Извршител по судска пресуда"),
        New SalaryCodeListEntry("320", "Извршител по судска пресуда", "Извршител по судска пресуда"),
        New SalaryCodeListEntry("555", "Надлежан орган за рефундирање/субвенционирање", "Ministry of Finance for social protection and social welfare")
    }

    ''' <summary>
    ''' Codes are four digits, and many have leading zeros, so "0050" must be matched as written.
    ''' "0043" and "0044" carry the same text under different codes. The list is not sorted by code.
    ''' </summary>
    Public ReadOnly VidStaz As New List(Of SalaryCodeListEntry) From {
        New SalaryCodeListEntry("2222", "Придонес за лица вон работен однос, осигурани во случај на настанување на инвалидност и телесно оштетување", ""),
        New SalaryCodeListEntry("0050", "Време поминато во работен однос со полно работно време", ""),
        New SalaryCodeListEntry("0040", "Време поминато на неплатено отсуство во текот на една каледарска година", ""),
        New SalaryCodeListEntry("0041", "Работа подолга од полно работно време", ""),
        New SalaryCodeListEntry("0042", "Време поминато во истражен затвор до 30 дена", ""),
        New SalaryCodeListEntry("0043", "Време поминато на издржување казна затвор до 30 дена", ""),
        New SalaryCodeListEntry("0044", "Време поминато на издржување казна затвор до 30 дена", ""),
        New SalaryCodeListEntry("0045", "Време поминато на принуден одмор во согласност со законските прописи", ""),
        New SalaryCodeListEntry("0046", "Време за кое се исплаќа зголемена плата остварена по основ на иновација, рационализиација и други видови на творештво", ""),
        New SalaryCodeListEntry("0047", "Време поминато во работен однос со неполно работно време", ""),
        New SalaryCodeListEntry("0049", "Изедначување на полно работно време на осигуреници кои работат во смени, но не пократко од 32 часа во неделата со оние работници кои работат, но не во смени, односно само претпладне", ""),
        New SalaryCodeListEntry("0055", "Време поминато на работа во странство на државјанин на РМ, кој заосновал работен однос кај работодавец кој вршИ дејност во странство односно деташирани работници", ""),
        New SalaryCodeListEntry("0065", "Време поминато како сезонски работи кое се пресметува како полно работно време", ""),
        New SalaryCodeListEntry("0066", "Време поминато на сезонски работи кое се пресметува како полно работно време", ""),
        New SalaryCodeListEntry("0067", "Време поминато на профессионална рехабилитација, односно преквалификација или доквалификација на која бил упатен инвалидот на трудот", ""),
        New SalaryCodeListEntry("0072", "Време поминато во задолжително осигурување на работници упатени на школкување, студии, стручно усовршување И специјализација", ""),
        New SalaryCodeListEntry("0080", "Време поминато во продолжено осигурување", ""),
        New SalaryCodeListEntry("0089", "Скратено работно време поради нега на потешко хендикепирано дете", ""),
        New SalaryCodeListEntry("0099", "Докупување на стаж, член 4 за воени лица", ""),
        New SalaryCodeListEntry("0048", "време поминато во работен однос со скратено работно време кое е изедначено со полното работно време", ""),
        New SalaryCodeListEntry("0017", "Министерство за внатрешни работи и одбрана", ""),
        New SalaryCodeListEntry("0068", "Работници со прераспредлба на работно време", ""),
        New SalaryCodeListEntry("0075", "Посебни исклучоци за работните часови според Законот за работни односи", ""),
        New SalaryCodeListEntry("3333", "вработен лице - договор со капитално поврзани - договори", ""),
        New SalaryCodeListEntry("4444", "вработено лице - договори на дело", ""),
        New SalaryCodeListEntry("5555", "невработено лице - договори на дело", ""),
        New SalaryCodeListEntry("7777", "пензионер - договори на дело", ""),
        New SalaryCodeListEntry("0057", "Скратено работно време за вработени по цлен 121 од ЗРО", ""),
        New SalaryCodeListEntry("0038", "Работно време по крајна конечна пресметка од Стечаен управник", ""),
        New SalaryCodeListEntry("6666", "Неполно работно време на практиканти", "")
    }

    ''' <summary>
    ''' Each entry is built from a code, a start date, a decimal, a second decimal, an end date and
    ''' a text, and the same code repeats once per date range. For example, "5" appears six times:
    ''' 2005 to 2008, 2009, 2010, 2011 to 2018, 2019, and 2020 to 2055. So a lookup by code alone
    ''' can return several entries, and the date must choose one. For each code shown, the ranges do
    ''' not overlap. Code "1" has no separate 2009 or 2010 entry, because its 2005 entry runs to the
    ''' end of 2010. Code "0" has a single entry covering 2005 to 2055.
    ''' </summary>
    Public ReadOnly VidBeneficiranStaz As New List(Of SalaryBeneficialServiceEntry) From {
        New SalaryBeneficialServiceEntry("5", New Date(2010, 1, 1), 7.5D, 1.417D, New Date(2010, 12, 31), "12/17"),
        New SalaryBeneficialServiceEntry("6", New Date(2010, 1, 1), 9D, 1.5D, New Date(2010, 12, 31), "12/18"),
        New SalaryBeneficialServiceEntry("2", New Date(2011, 1, 1), 3D, 1.167D, New Date(2018, 12, 31), "12/14"),
        New SalaryBeneficialServiceEntry("3", New Date(2011, 1, 1), 4.5D, 1.25D, New Date(2018, 12, 31), "12/15"),
        New SalaryBeneficialServiceEntry("4", New Date(2011, 1, 1), 6D, 1.333D, New Date(2018, 12, 31), "12/16"),
        New SalaryBeneficialServiceEntry("5", New Date(2011, 1, 1), 7.5D, 1.417D, New Date(2018, 12, 31), "12/17"),
        New SalaryBeneficialServiceEntry("6", New Date(2011, 1, 1), 9D, 1.5D, New Date(2018, 12, 31), "12/18"),
        New SalaryBeneficialServiceEntry("0", New Date(2005, 1, 1), 0D, 1D, New Date(2055, 12, 31), "12/12"),
        New SalaryBeneficialServiceEntry("1", New Date(2005, 1, 1), 1.77D, 1.083D, New Date(2010, 12, 31), "12/13"),
        New SalaryBeneficialServiceEntry("2", New Date(2005, 1, 1), 3.53D, 1.167D, New Date(2008, 12, 31), "12/14"),
        New SalaryBeneficialServiceEntry("3", New Date(2005, 1, 1), 5.3D, 1.25D, New Date(2008, 12, 31), "12/15"),
        New SalaryBeneficialServiceEntry("4", New Date(2005, 1, 1), 7.07D, 1.333D, New Date(2008, 12, 31), "12/16"),
        New SalaryBeneficialServiceEntry("5", New Date(2005, 1, 1), 8.83D, 1.417D, New Date(2008, 12, 31), "12/17"),
        New SalaryBeneficialServiceEntry("6", New Date(2005, 1, 1), 10.6D, 1.5D, New Date(2008, 12, 31), "12/18"),
        New SalaryBeneficialServiceEntry("2", New Date(2009, 1, 1), 3.17D, 1.167D, New Date(2009, 12, 31), "12/14"),
        New SalaryBeneficialServiceEntry("3", New Date(2009, 1, 1), 4.75D, 1.25D, New Date(2009, 12, 31), "12/15"),
        New SalaryBeneficialServiceEntry("4", New Date(2009, 1, 1), 6.33D, 1.333D, New Date(2009, 12, 31), "12/16"),
        New SalaryBeneficialServiceEntry("5", New Date(2009, 1, 1), 7.92D, 1.417D, New Date(2009, 12, 31), "12/17"),
        New SalaryBeneficialServiceEntry("6", New Date(2009, 1, 1), 9.5D, 1.5D, New Date(2009, 12, 31), "12/18"),
        New SalaryBeneficialServiceEntry("2", New Date(2010, 1, 1), 3D, 1.167D, New Date(2010, 12, 31), "12/14"),
        New SalaryBeneficialServiceEntry("3", New Date(2010, 1, 1), 4.5D, 1.25D, New Date(2010, 12, 31), "12/15"),
        New SalaryBeneficialServiceEntry("4", New Date(2010, 1, 1), 6D, 1.333D, New Date(2010, 12, 31), "12/16"),
        New SalaryBeneficialServiceEntry("1", New Date(2011, 1, 1), 1.5D, 1.083D, New Date(2018, 12, 31), "12/13"),
        New SalaryBeneficialServiceEntry("2", New Date(2019, 1, 1), 3.07D, 1.167D, New Date(2019, 12, 31), "12/14"),
        New SalaryBeneficialServiceEntry("1", New Date(2019, 1, 1), 1.53D, 1.083D, New Date(2019, 12, 31), "12/13"),
        New SalaryBeneficialServiceEntry("3", New Date(2019, 1, 1), 4.6D, 1.25D, New Date(2019, 12, 31), "12/15"),
        New SalaryBeneficialServiceEntry("4", New Date(2019, 1, 1), 6.13D, 1.333D, New Date(2019, 12, 31), "12/16"),
        New SalaryBeneficialServiceEntry("5", New Date(2019, 1, 1), 7.67D, 1.417D, New Date(2019, 12, 31), "12/17"),
        New SalaryBeneficialServiceEntry("6", New Date(2019, 1, 1), 9.2D, 1.5D, New Date(2019, 12, 31), "12/18"),
        New SalaryBeneficialServiceEntry("1", New Date(2020, 1, 1), 1.57D, 1.083D, New Date(2055, 12, 31), "12/13"),
        New SalaryBeneficialServiceEntry("2", New Date(2020, 1, 1), 3.13D, 1.167D, New Date(2055, 12, 31), "12/14"),
        New SalaryBeneficialServiceEntry("3", New Date(2020, 1, 1), 4.7D, 1.25D, New Date(2055, 12, 31), "12/15"),
        New SalaryBeneficialServiceEntry("4", New Date(2020, 1, 1), 6.27D, 1.333D, New Date(2055, 12, 31), "12/16"),
        New SalaryBeneficialServiceEntry("5", New Date(2020, 1, 1), 7.83D, 1.417D, New Date(2055, 12, 31), "12/17"),
        New SalaryBeneficialServiceEntry("6", New Date(2020, 1, 1), 9.4D, 1.5D, New Date(2055, 12, 31), "12/18")
    }

    ''' <summary>
    ''' These sets are filled once, while the module initializes, from the lists declared above. VB
    ''' runs module field initializers in declaration order, so each set must stay below the list it
    ''' reads. If a set moved above its list, Select would be handed a list that is still Nothing,
    ''' and the module would fail to initialize with an exception. Adding or removing list entries
    ''' at run time does not change the set, so ContainsCode keeps answering from the contents
    ''' captured at startup. A duplicate code in a list collapses into one set entry without any
    ''' error, so a repeated code goes unnoticed here.
    ''' </summary>
    Public ReadOnly OpstiniCodes As HashSet(Of String) = New HashSet(Of String)(Opstini.Select(Function(item) item.Code), StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Codes here are three digits but not contiguous. "125" and "126" are missing between "124"
    ''' and "127", so a value inside the numeric span can still be rejected. Several members also
    ''' occur in other sets with a different meaning: "110" is a municipality in OpstiniCodes, and
    ''' "150" is in NadlezenOrganCodes. A true result therefore only means the code is a valid
    ''' obligor type, not that it is right for any other field. Because distinct codes share a text,
    ''' the set holds every one of them separately. A check by description could not tell "310" from
    ''' "320".
    ''' </summary>
    Public ReadOnly VidObvrzniciCodes As HashSet(Of String) = New HashSet(Of String)(VidObvrznici.Select(Function(item) item.Code), StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Matched by exact text after trimming. A code missing from VidObvrski is rejected even when
    ''' it exists in another list, for example "183", which is a municipality code.
    ''' </summary>
    Public ReadOnly VidObvrskiCodes As HashSet(Of String) = New HashSet(Of String)(VidObvrski.Select(Function(item) item.Code), StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Four-digit codes with leading zeros. "50" and "050" do not match "0050".
    ''' </summary>
    Public ReadOnly VidStazCodes As HashSet(Of String) = New HashSet(Of String)(VidStaz.Select(Function(item) item.Code), StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Membership follows the list exactly, so gaps in the numbering are real rejections. "016" to
    ''' "020", "022", "024" and "036" are not members. "020", "022" and "024" appear only in
    ''' VidNadomestoci, which has no set of its own, so checking those codes here returns False.
    ''' Codes are padded to three digits: "1" and "01" fail while "001" passes. "246" and "122" are
    ''' members alongside the low codes, so a check on numeric range is no substitute for this set.
    ''' </summary>
    Public ReadOnly RabotniCasoviCodes As HashSet(Of String) = New HashSet(Of String)(RabotniCasovi.Select(Function(item) item.Code), StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Only the unpadded digits "1" to "8" are members.
    ''' </summary>
    Public ReadOnly SifriDvizenjeCodes As HashSet(Of String) = New HashSet(Of String)(SifriDvizenje.Select(Function(item) item.Code), StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' This set holds only the ten codes in Osloboduvanja, and they are sparse. "005" to "008",
    ''' "010" to "014" and every other unlisted value return False, even though they sit between
    ''' valid codes. Codes "001" to "004", "009", "015", "034" and "050" are also members of
    ''' RabotniCasoviCodes with unrelated meanings. A code that passes here can pass there too, so
    ''' each field must be checked against its own set. The three-digit padding must be kept: "1" or
    ''' "9" is rejected, and only "001" or "009" matches.
    ''' </summary>
    Public ReadOnly OsloboduvanjaCodes As HashSet(Of String) = New HashSet(Of String)(Osloboduvanja.Select(Function(item) item.Code), StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Members are the four-digit "40xx" codes plus "5000" and "5001". The "40xx" values are not a
    ''' continuous run: "4014" to "4020" and "4023" to "4030", for example, are absent, so a range
    ''' check would admit codes this set rejects. Every code in these sets consists of digits,
    ''' except the slash in "128/0", so the ignore-case comparer gives the same answers as a plain
    ''' ordinal one for the current data. It would only matter if a code containing letters were
    ''' added to a list.
    ''' </summary>
    Public ReadOnly PlaviKartoniCodes As HashSet(Of String) = New HashSet(Of String)(PlaviKartoni.Select(Function(item) item.Code), StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Built from NadlezniOrgani. "128/0" is a member, while "128" on its own is not.
    ''' </summary>
    Public ReadOnly NadlezenOrganCodes As HashSet(Of String) = New HashSet(Of String)(NadlezniOrgani.Select(Function(item) item.Code), StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Returns False for Nothing, an empty string or whitespace without touching the set, so a
    ''' blank field never counts as a valid code. Only surrounding whitespace is trimmed: " 183 " is
    ''' accepted, but "128 /0" is not, because inner spaces stay. Case handling comes from the
    ''' comparer of the set passed in. For the sets above that is ordinal and ignores case, with no
    ''' culture rules. Leading zeros matter because codes are compared as text: "1" does not match
    ''' "001", and "50" does not match "0050". If codes is Nothing and value is not blank, the call
    ''' throws NullReferenceException. The caller must pass the set that belongs to the field being
    ''' checked, because the same code text appears in several lists.
    ''' </summary>
    Public Function ContainsCode(codes As HashSet(Of String), value As String) As Boolean
        ' The blank check comes first so that Trim is never called on Nothing. AndAlso stops
        ' evaluation there.
        Return Not String.IsNullOrWhiteSpace(value) AndAlso codes.Contains(value.Trim())
    End Function
End Module
