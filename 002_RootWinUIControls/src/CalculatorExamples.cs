/*
 * Builds a localized menu of calculator examples for a text editor. Text maps a language tag to a
 * row of Labels and returns the entry at a key, and Build uses it to label each menu item.
 * Clicking an item passes the item's compact expression string to the caller's insert callback,
 * which decides how it lands in the editor. Labels are resolved once, from the editor's Language
 * at build time, so changing that language later leaves an existing menu unchanged.
 */
using System;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Input;
using Microsoft.UI.Xaml.Media;
using Windows.System;

namespace Root.WinUI.Controls;

internal static class CalculatorExamples
{
    /// <summary>
    /// Position in this array is the row index in Labels, so the two must stay in the same order;
    /// "mk" at index 0 is also the fallback row.
    /// </summary>
    private static readonly string[] Languages = ["mk", "en", "sq", "tr", "de", "it", "fr", "ru", "es", "sr", "el", "zh", "ar"];
    /// <summary>
    /// Each row is split on '|' into entries addressed by key: 0 is the menu heading, 1 to 16 are
    /// operation names used as item prefixes, 17 is the argument and decimal note, and 18 is the
    /// usage hint. The English row has 19 entries.
    /// </summary>
    private static readonly string[][] Labels =
    [
        "Пресметки и примери|Собирање|Одземање|Множење|Делење|Загради|Степен|Квадратен корен|Апсолутна вредност|Заокружување|Заокружи надолу|Заокружи нагоре|Најмала вредност|Најголема вредност|Остаток при делење|Процент|Константа|Аргументи: ; · Децимали: . или ,|Избери пример за внесување; Enter пресметува.".Split('|'),
        "Calculations and examples|Addition|Subtraction|Multiplication|Division|Parentheses|Power|Square root|Absolute value|Rounding|Round down|Round up|Minimum|Maximum|Remainder|Percentage|Constant|Arguments: ; · Decimals: . or ,|Select an example to insert; Enter calculates.".Split('|'),
        "Llogaritje dhe shembuj|Mbledhje|Zbritje|Shumëzim|Pjesëtim|Kllapa|Fuqi|Rrënjë katrore|Vlerë absolute|Rrumbullakim|Rrumbullako poshtë|Rrumbullako lart|Vlera më e vogël|Vlera më e madhe|Mbetje e pjesëtimit|Përqindje|Konstante|Argumente: ; · Dhjetore: . ose ,|Zgjidhni një shembull për futje; Enter llogarit.".Split('|'),
        "Hesaplamalar ve örnekler|Toplama|Çıkarma|Çarpma|Bölme|Parantezler|Üs|Karekök|Mutlak değer|Yuvarlama|Aşağı yuvarla|Yukarı yuvarla|En küçük değer|En büyük değer|Bölümden kalan|Yüzde|Sabit|Bağımsız değişkenler: ; · Ondalık: . veya ,|Eklemek için bir örnek seçin; Enter hesaplar.".Split('|'),
        "Berechnungen und Beispiele|Addition|Subtraktion|Multiplikation|Division|Klammern|Potenz|Quadratwurzel|Absolutwert|Runden|Abrunden|Aufrunden|Minimum|Maximum|Divisionsrest|Prozent|Konstante|Argumente: ; · Dezimalzeichen: . oder ,|Beispiel zum Einfügen wählen; Enter berechnet.".Split('|'),
        "Calcoli ed esempi|Addizione|Sottrazione|Moltiplicazione|Divisione|Parentesi|Potenza|Radice quadrata|Valore assoluto|Arrotondamento|Arrotonda per difetto|Arrotonda per eccesso|Minimo|Massimo|Resto della divisione|Percentuale|Costante|Argomenti: ; · Decimali: . oppure ,|Seleziona un esempio da inserire; Enter calcola.".Split('|'),
        "Calculs et exemples|Addition|Soustraction|Multiplication|Division|Parenthèses|Puissance|Racine carrée|Valeur absolue|Arrondi|Arrondir vers le bas|Arrondir vers le haut|Minimum|Maximum|Reste de division|Pourcentage|Constante|Arguments : ; · Décimales : . ou ,|Choisissez un exemple à insérer ; Enter calcule.".Split('|'),
        "Вычисления и примеры|Сложение|Вычитание|Умножение|Деление|Скобки|Степень|Квадратный корень|Абсолютное значение|Округление|Округлить вниз|Округлить вверх|Минимум|Максимум|Остаток от деления|Процент|Константа|Аргументы: ; · Десятичный знак: . или ,|Выберите пример для вставки; Enter вычисляет.".Split('|'),
        "Cálculos y ejemplos|Suma|Resta|Multiplicación|División|Paréntesis|Potencia|Raíz cuadrada|Valor absoluto|Redondeo|Redondear hacia abajo|Redondear hacia arriba|Mínimo|Máximo|Resto de división|Porcentaje|Constante|Argumentos: ; · Decimales: . o ,|Seleccione un ejemplo para insertar; Enter calcula.".Split('|'),
        "Прорачуни и примери|Сабирање|Одузимање|Множење|Дељење|Заграде|Степен|Квадратни корен|Апсолутна вредност|Заокруживање|Заокружи наниже|Заокружи навише|Најмања вредност|Највећа вредност|Остатак при дељењу|Проценат|Константа|Аргументи: ; · Децимале: . или ,|Изаберите пример за унос; Enter израчунава.".Split('|'),
        "Υπολογισμοί και παραδείγματα|Πρόσθεση|Αφαίρεση|Πολλαπλασιασμός|Διαίρεση|Παρενθέσεις|Δύναμη|Τετραγωνική ρίζα|Απόλυτη τιμή|Στρογγυλοποίηση|Στρογγυλοποίηση κάτω|Στρογγυλοποίηση πάνω|Ελάχιστο|Μέγιστο|Υπόλοιπο διαίρεσης|Ποσοστό|Σταθερά|Ορίσματα: ; · Δεκαδικά: . ή ,|Επιλέξτε παράδειγμα για εισαγωγή· Enter υπολογίζει.".Split('|'),
        "计算与示例|加法|减法|乘法|除法|括号|乘方|平方根|绝对值|四舍五入|向下取整|向上取整|最小值|最大值|除法余数|百分比|常量|参数分隔符：; · 小数点：. 或 ,|选择示例以插入；按 Enter 计算。".Split('|'),
        "حسابات وأمثلة|الجمع|الطرح|الضرب|القسمة|الأقواس|القوة|الجذر التربيعي|القيمة المطلقة|التقريب|التقريب لأسفل|التقريب لأعلى|أصغر قيمة|أكبر قيمة|باقي القسمة|النسبة المئوية|ثابت|فاصل الوسائط: ; · العلامة العشرية: . أو ,|اختر مثالاً لإدراجه؛ Enter يحسب النتيجة.".Split('|')
    ];

    /// <summary>
    /// Named keys for Text; key 0 is the heading of the examples menu.
    /// </summary>
    internal static class TextKey
    {
        internal const int Examples = 0;
    }

    internal static string Text(string language, int key)
    {
        // Only the primary subtag is kept, so "en-US" becomes "en" and "zh_Hans" becomes "zh"; a
        // null, empty or blank language selects "mk".
        string code = string.IsNullOrWhiteSpace(language) ? "mk" : language.Split('-', '_')[0].ToLowerInvariant();
        int index = Array.IndexOf(Languages, code);
        // An unknown code such as "pt" gives index -1 and falls back to row 0. A key outside a
        // row's range throws IndexOutOfRangeException.
        return Labels[index < 0 ? 0 : index][key];
    }

    /// <summary>
    /// The editor is read only for its Language. Each item hands its expression to insert, so the
    /// caller controls where and how the text is placed.
    /// </summary>
    internal static MenuFlyout Build(TextBox editor, Action<string> insert)
    {
        Style presenterStyle = new() { TargetType = typeof(MenuFlyoutPresenter) };
        // A 560-pixel height cap keeps the long list from growing past that height; taller content
        // has to scroll.
        presenterStyle.Setters.Add(new Setter(FrameworkElement.MaxHeightProperty, 560d));
        MenuFlyout flyout = new() { MenuFlyoutPresenterStyle = presenterStyle };
        (int, string, string)[] examples =
        [
            (1, "2 + 3 = 5", "2+3"),
            (2, "8 - 3 = 5", "8-3"),
            (3, "4 × 5 = 20", "4*5"),
            (4, "20 / 4 = 5  (÷, :)", "20/4"),
            (5, "(2 + 3) * 4 = 20", "(2+3)*4"),
            (6, "2^3 = 8", "2^3"),
            (6, "pow(2;3) = 8", "pow(2;3)"),
            (7, "sqrt(25) = 5", "sqrt(25)"),
            (8, "abs(-5) = 5", "abs(-5)"),
            (9, "round(2.346;2) = 2.35", "round(2.346;2)"),
            (10, "floor(2.8) = 2", "floor(2.8)"),
            (11, "ceil(2.2) = 3  (ceiling)", "ceil(2.2)"),
            (12, "min(2;5;3) = 2", "min(2;5;3)"),
            (13, "max(2;5;3) = 5", "max(2;5;3)"),
            (14, "10 % 3 = 1 · mod(10;3)", "mod(10;3)"),
            (15, "100*pct(20) = 20", "100*pct(20)"),
            (16, "pi ≈ 3.14159", "pi"),
            (16, "e ≈ 2.71828", "e")
        ];

        // The key selects the localized category name and can repeat: 6 labels both the power
        // examples and 16 labels both constants.
        foreach ((int key, string label, string value) in examples)
        {
            // With a German editor, key 6 produces "Potenz — 2^3 = 8", while clicking the item
            // inserts only "2^3".
            MenuFlyoutItem item = new() { Text = $"{Text(editor.Language, key)} — {label}" };
            // The handler captures this iteration's value, so each item inserts its own
            // expression.
            item.Click += (_, _) => insert(value);
            flyout.Items.Add(item);
        }

        // The two disabled items after the separator are footer notes, keys 17 and 18, and cannot
        // be clicked.
        flyout.Items.Add(new MenuFlyoutSeparator());
        flyout.Items.Add(new MenuFlyoutItem { Text = Text(editor.Language, 17), IsEnabled = false });
        flyout.Items.Add(new MenuFlyoutItem { Text = Text(editor.Language, 18), IsEnabled = false });
        return flyout;
    }
}
