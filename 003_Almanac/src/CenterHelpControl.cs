/*
 * Builds a searchable, role-filtered list of fixed help guides for an education center and
 * rebuilds it whenever the language changes. ApplyLanguage clears the panel and creates the
 * header, role picker, search box, result count and results area. A local Refresh then filters the
 * static Guides table by the selected role and the search text, and shows one expander per match.
 * The role and query live in fields, so a language switch keeps the current filters. Guides with a
 * target can show a button that passes that target to the caller's open callback.
 */
using System.Globalization;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Automation;
using Microsoft.UI.Xaml.Controls;
using TranslateX;

namespace Almanac;

internal sealed class CenterHelpControl : StackPanel
{
    /// <summary>
    /// Id feeds the per-entry automation ids, and Role must equal one of the role picker's tags or
    /// "all". Target is the key handed to the open callbacks; it is empty when no procedure can be
    /// opened. Title, Summary and Steps hold source-language text that is translated only when
    /// shown.
    /// </summary>
    private sealed record Guide(string Id, string Role, string Title, string Summary, string Target, string[] Steps);

    /// <summary>
    /// Called with a guide's Target when its button is clicked; when null, no button is ever shown.
    /// </summary>
    private readonly Func<string, Task>? _open;
    /// <summary>
    /// Decides per Target whether the button appears; when null, no button is shown even if _open
    /// is set.
    /// </summary>
    private readonly Func<string, bool>? _canOpen;
    private LanguageX _language;
    /// <summary>
    /// Reads _language at call time, so ApplyLanguage must assign it before any label is built.
    /// </summary>
    private string T(string text) => KindergartenService.Translate(text, _language);
    /// <summary>
    /// Keeps its value across language rebuilds and is written only from a picker item's Tag, so
    /// the lookup that restores the selection always finds an item.
    /// </summary>
    private string _role = "all";
    private string _query = "";
    /// <summary>
    /// Eleven guides: seven for administration, one each for teacher, parent and student, and one
    /// for "all" that appears under every role filter. The teacher, parent and student guides have
    /// an empty Target, so they never get an open button.
    /// </summary>
    private static readonly Guide[] Guides = [
        new("setup","administration","Поставување на центарот","Подгответе ги периодите, луѓето и програмите пред првиот час.","center_setup",["Проверете ги називот, адресата и контактите на установата.","Додајте период, наставници, предмети и групи; потоа поврзете ги програмите.","Проверете ги овластувањата, документите и резервните копии пред продукциска работа."]),
        new("admission","administration","Прием и договор","Следете го детето од апликација до потпишан договор и избрани термини.","application",["Изберете период, група и програма при внесување апликација.","Поднесете за одобрување; вратениот документ дополнете го пред повторно поднесување.","Проверете ги потписниците и оригиналот, па евидентирајте го потпишувањето и проверете го запишувањето."]),
        new("calendar","administration","Календар на центарот","Прегледајте ги часовите, пријавените деца и присуството по ден или недела.","center_calendar",["Изберете датум и филтри за период, група, наставник, просторија или дете.","Отворете конкретен час за да ги видите резервациите и евидентираното присуство.","За откажување или презакажување користете ја посебната постапка во календарот; проверете ги ресурсите, замените и известувањата."]),
        new("lessons","administration","Лекции и материјали","Поврзете ја подготовката со програмата и конкретниот час.","lessons",["Изберете предмет, тема и лекција во библиотеката.","Зачувајте ја содржината и прикачете ги потребните материјали.","Поврзете ја лекцијата со програмата и часот; проверете ја зачуваната копија."]),
        new("rights","administration","Старателски права и согласности","Проверувајте ги одделно правата за гледање, комуникација и преземање.","guardian_rights",["Поврзете го старателот со точното дете и проверете го основот на овластувањето.","Наведете рок и опфат; евидентирајте ја согласноста со проверен потписник и оригинал.","При преземање проверете го идентитетот лично; повлечено право не се користи повторно."]),
        new("pricing","administration","Ценовници на центарот","Подгответе цена за курс, месец, час или пакет и проверете ја важноста пред одобрување.","center_prices",["Изберете програма, единица, платено или бесплатно, точен денарски износ и период на важност.","Зачувајте нацрт; сопственикот или директорот ги прегледува последиците и ја одобрува цената.","За промена на одобрена цена создадете нова верзија; претходната цена и сите одлуки остануваат во историјата.","Ценовникот сам по себе не создава фактура, фискална сметка или уплата."]),
        new("recovery","administration","Резервни копии и обновување","Зачуван пакет и успешно обновување се одделни чекори.","security_backups",["Проверете кои податоци и оригинали ги опфаќа пакетот.","Чувајте ја recovery лозинката одделно и следете ја одобрената политика за копии.","Обновување проверувајте само во одобрен изолиран target; проверка на пакет не е продукциски restore."]),
        new("teacher","teacher","Наставнички пристап во центарот","Отворете ги доделените часови и зачуваните лекции; внесете присуство и свој извештај.","",["Побарајте од управата потврдено поврзување на вашиот профил со наставничкиот запис.","Во „Мои часови“ отворете ја подготовката и внесете присуство само за доделените деца.","Зачувајте нацрт на извештај; по завршен час прегледајте го присуството и изречно потврдете го одржувањето.","Родителското објавување и наплатата се одобруваат одделно."]),
        new("parent","parent","Родителски пристап во центарот","Прегледувајте ги дозволените објави за вашите поврзани деца и важечките известувања за часови.","",["Изберете го точниот детски профил и проверете ги важечките права за гледање.","Се прикажува само одобрена содржина; интерните наставнички белешки остануваат приватни.","Проверувајте ги известувањата за часови; означувањето „Прочитано“ не е согласност или потпис.","Правото за преземање дете се проверува одделно од сродството и плаќањето."]),
        new("child","student","Детски пристап во центарот","Отвори ги своите одобрени белешки, приватни активности и наставнички одговори.","",["За предизвик, анкета или самопроцена одговори во својата доделена активност.","Наставникот може да врати текстуална изработка за доработка; туѓи одговори не се прикажуваат.","Ако нешто те загрижува, испрати приватна пријава до управата преку активноста."]),
        new("support","all","Помош при прекин или грешка","Зачувајте го контекстот и проверете го исходот пред повторно запишување.","support",["По неизвесно зачувување прво проверете го статусот; не создавајте нов дупликат.","Пријавете ја постапката и времето на грешката, без лозинки или целосни детски досиеја.","За проблем со права побарајте одобрена промена од одговорното лице на центарот."]),
    ];
    /// <summary>
    /// Layout and the root automation id are set once here; ApplyLanguage runs last and builds all
    /// of the content.
    /// </summary>
    internal CenterHelpControl(LanguageX language, Func<string, Task>? open = null, Func<string, bool>? canOpen = null)
    {
        _open = open;
        _canOpen = canOpen;
        Spacing = 16;
        Padding = new Thickness(16);
        AutomationProperties.SetAutomationId(this, "CenterGuide");
        ApplyLanguage(language);
    }

    internal void ApplyLanguage(LanguageX language)
    {
        _language = language;
        // Clears the previous controls and their event handlers so that the rebuild does not stack
        // a second copy.
        Children.Clear();
        // Sets the layout direction from the language. Only Arabic switches to RightToLeft.
        FlowDirection = language == LanguageX.Arapski ? FlowDirection.RightToLeft : FlowDirection.LeftToRight;
        TextBlock Label(string text, double size = 15) => new TextBlock { Text = T(text), FontSize = size, TextWrapping = TextWrapping.Wrap, IsTextSelectionEnabled = true };
        Children.Add(Label("Упатства за образовен центар", 26));
        Children.Add(Label("Пребарувајте постапки по улога. Упатството не доделува права и не ја потврдува продукциската подготвеност.", 15));
        var role = new ComboBox { Header = T("Улога"), MinWidth = 240 };
        AutomationProperties.SetAutomationId(role, "CenterGuideRole");
        foreach (var (id, label) in new[] { ("all","Сите улоги"), ("administration","Управа"), ("teacher","Наставник"), ("parent","Родител"), ("student","Дете") })
            role.Items.Add(new ComboBoxItem { Content = T(label), Tag = id });
        // Restores the saved role before SelectionChanged is hooked up below, so this assignment
        // does not trigger an early Refresh.
        role.SelectedItem = role.Items.OfType<ComboBoxItem>().First(i => (string)i.Tag! == _role);
        // Reuses the saved query so the search text survives a language switch.
        var search = new TextBox { Header = T("Пребарај упатства"), Text = _query, MaxLength = 150 };
        AutomationProperties.SetAutomationId(search, "CenterGuideSearch");
        Children.Add(role); Children.Add(search);
        var count = Label("", 15);
        AutomationProperties.SetAutomationId(count, "CenterGuideResultCount");
        Children.Add(count);
        var results = new StackPanel { Spacing = 12 };
        AutomationProperties.SetAutomationId(results, "CenterGuideResults");
        Children.Add(results);
        void Refresh()
        {
            results.Children.Clear();
            // Matching uses the current language's culture rules, with case ignored.
            var compare = AlmanacValues.Culture(_language).CompareInfo;
            // Selecting "all" shows every guide, and a guide whose role is "all" shows under any
            // filter. For example, "teacher" matches the teacher guide and the support guide, so
            // the count is 2.
            var matches = Guides.Where(g => (_role == "all" || g.Role == "all" || g.Role == _role)
                && (_query.Trim() == "" || compare.IndexOf(string.Join(" ", new[] { T(g.Title), T(g.Summary) }.Concat(g.Steps.Select(T))), _query.Trim(), CompareOptions.IgnoreCase) >= 0)).ToArray();
            // The number is formatted with the current language's culture.
            count.Text = T("Пронајдени упатства") + ": " + matches.Length.ToString(AlmanacValues.Culture(_language));
            foreach (var guide in matches)
            {
                var content = new StackPanel { Spacing = 10 };
                content.Children.Add(Label(guide.Summary));
                // Steps are numbered from 1 in the order stored in the table.
                for (var i = 0; i < guide.Steps.Length; i++) content.Children.Add(Label((i + 1) + ". " + T(guide.Steps[i])));
                if (_open != null && guide.Target != "" && (_canOpen?.Invoke(guide.Target) ?? false))
                {
                    var button = new Button { Content = T("Отвори постапка") };
                    AutomationProperties.SetAutomationId(button, "CenterGuideOpen-" + guide.Id);
                    // Disables the button while the callback runs so a double click cannot open
                    // the procedure twice. The finally block re-enables it even when the callback
                    // throws, and the exception still leaves the handler.
                    button.Click += async (_, _) => { button.IsEnabled = false; try { await _open(guide.Target); } finally { button.IsEnabled = true; } };
                    content.Children.Add(button);
                }
                var entry = new Expander { Header = T(guide.Title), Content = content, HorizontalAlignment = HorizontalAlignment.Stretch, HorizontalContentAlignment = HorizontalAlignment.Stretch };
                AutomationProperties.SetAutomationId(entry, "CenterGuideEntry-" + guide.Id);
                results.Children.Add(entry);
            }
            // Shown after the count reads 0, so an empty result shows a message instead of a blank
            // area.
            if (matches.Length == 0) results.Children.Add(Label("Нема упатства за избраните филтри."));
        }
        // Saves the chosen role in the field so later rebuilds can restore it, then refilters.
        role.SelectionChanged += (_, _) => { _role = (string)((ComboBoxItem)role.SelectedItem).Tag!; Refresh(); };
        // Refilters on every text change; each call rebuilds all result controls.
        search.TextChanged += (_, _) => { _query = search.Text; Refresh(); };
        // Fills the results once for the restored filters; the handlers above only react to later
        // changes.
        Refresh();
    }
}
