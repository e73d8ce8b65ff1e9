/*
 * Adds a context flyout to a calculator TextBox with three extra commands: an examples submenu, a
 * submenu of operators, constants and functions, and a button that opens a capabilities page in
 * the system's default handler. Attach creates at most one ContextMenuBinding per editor and
 * stores it in a weak table. Each time the flyout opens, the binding sets its labels from the
 * editor's Language, disables the two insert commands for read-only editors and rebuilds both
 * submenus. Every insert goes through Insert, which replaces the current selection and places the
 * caret.
 */
namespace Root.WinUI.Controls;

using System.Globalization;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Input;

internal static class CalculatorContextMenu
{
  private const string CapabilitiesUrl = "https://calculator.example/software/common-controls/RootCalculatorBox/";
  /// <summary>
  /// The weak table ties each binding's lifetime to its editor without keeping the editor alive,
  /// and lets Attach detect an editor that is already bound.
  /// </summary>
  private static readonly ConditionalWeakTable<TextBox, ContextMenuBinding> Bindings = new();
  /// <summary>
  /// CaretOffset 1 on "()" leaves the caret between the parentheses so the user can type the inner
  /// expression straight away.
  /// </summary>
  private static readonly InsertElement[] Operators = [new InsertElement("+", " + "), new InsertElement("−", " - "), new InsertElement("*", " * "), new InsertElement("×", " × "), new InsertElement("/", " / "), new InsertElement("÷", " ÷ "), new InsertElement(":", " : "), new InsertElement("^", " ^ "), new InsertElement("%", " % "), new InsertElement("( )", "()", 1), new InsertElement(";", ";")];
  private static readonly InsertElement[] Constants = [new InsertElement("pi", "pi"), new InsertElement("e", "e")];
  /// <summary>
  /// Each caret offset lands just after the opening parenthesis; for "round(;2)" the offset 6 puts
  /// the caret before ';', ready for the value, with 2 decimal places prefilled.
  /// </summary>
  private static readonly InsertElement[] Functions =
  [
    new("sqrt(x)", "sqrt()", 5),
    new("abs(x)", "abs()", 4),
    new("round(x; n)", "round(;2)", 6),
    new("floor(x)", "floor()", 6),
    new("ceil(x)", "ceil()", 5),
    new("ceiling(x)", "ceiling()", 8),
    new("min(a; b; …)", "min(;)", 4),
    new("max(a; b; …)", "max(;)", 4),
    new("pow(x; y)", "pow(;)", 4),
    new("mod(x; y)", "mod(;)", 4),
    new("pct(x)", "pct()", 4),
  ];

  /// <summary>
  /// Calling this again for the same editor does nothing, so repeated calls never stack handlers or
  /// replace the flyout.
  /// </summary>
  internal static void Attach(TextBox editor)
  {
    if (Bindings.TryGetValue(editor, out _))
      return;

    Bindings.Add(editor, new ContextMenuBinding(editor));
  }

  /// <summary>
  /// The three groups are split by separators in a fixed order: operators, then constants, then
  /// functions.
  /// </summary>
  private static MenuFlyout BuildElementsFlyout(TextBox editor)
  {
    MenuFlyout flyout = new();

    AddElements(flyout, editor, Operators);
    flyout.Items.Add(new MenuFlyoutSeparator());
    AddElements(flyout, editor, Constants);
    flyout.Items.Add(new MenuFlyoutSeparator());
    AddElements(flyout, editor, Functions);

    return flyout;
  }

  private static void AddElements(MenuFlyout flyout, TextBox editor, IEnumerable<InsertElement> elements)
  {
    foreach (InsertElement element in elements)
    {
      MenuFlyoutItem item = new() { Text = element.Label };
      // Each click handler captures its own element, because foreach gives every iteration a fresh
      // variable.
      item.Click += (_, _) => Insert(editor, element);
      flyout.Items.Add(item);
    }
  }

  private static void Insert(TextBox editor, InsertElement element)
  {
    // Both values are clamped so a stale selection cannot index past the text. For example, with
    // text "12", caret at 2 and "sqrt()" with offset 5, the result is "12sqrt()" and the caret
    // goes to 7, inside the parentheses.
    int start = Math.Clamp(editor.SelectionStart, 0, editor.Text.Length);
    int length = Math.Clamp(editor.SelectionLength, 0, editor.Text.Length - start);

    editor.Text = editor.Text[..start] + element.Text + editor.Text[(start + length)..];
    editor.SelectionStart = start + (element.CaretOffset ?? element.Text.Length);
    editor.SelectionLength = 0;
    editor.Focus(FocusState.Programmatic);
  }

  /// <summary>
  /// "de-DE" and "pt_BR" become "de" and "pt". An empty or blank Language falls back to the current
  /// UI culture's two-letter name, and the result is always lower case.
  /// </summary>
  private static string ResolveLanguage(string language)
  {
    return (string.IsNullOrWhiteSpace(language) ? CultureInfo.CurrentUICulture.TwoLetterISOLanguageName : language.Split(['-', '_'])[0]).ToLowerInvariant();
  }

  /// <summary>
  /// Any code not listed, including one from an unrecognised culture, gets the pair in the final
  /// arm.
  /// </summary>
  private static MenuLabels Labels(string language) => language switch
  {
    "en" => new MenuLabels("Insert element", "Explore capabilities"),
    "sq" => new MenuLabels("Fut element", "Shiko mundësitë"),
    "tr" => new MenuLabels("Öğe ekle", "Özellikleri keşfet"),
    "de" => new MenuLabels("Element einfügen", "Möglichkeiten ansehen"),
    "it" => new MenuLabels("Inserisci elemento", "Esplora le funzionalità"),
    "fr" => new MenuLabels("Insérer un élément", "Découvrir les possibilités"),
    "ru" => new MenuLabels("Вставить элемент", "Посмотреть возможности"),
    "es" => new MenuLabels("Insertar elemento", "Explorar posibilidades"),
    "sr" => new MenuLabels("Уметни елемент", "Прегледај могућности"),
    "el" => new MenuLabels("Εισαγωγή στοιχείου", "Δείτε τις δυνατότητες"),
    "zh" => new MenuLabels("插入元素", "查看功能"),
    "ar" => new MenuLabels("إدراج عنصر", "استعراض الإمكانات"),
    _ => new MenuLabels("Вметни елемент", "Разгледај можности"),
  };

  /// <summary>
  /// Owns the editor's flyout and reuses the same three buttons, so only their labels, enabled
  /// state and submenus change between openings.
  /// </summary>
  private sealed class ContextMenuBinding
  {
    private readonly TextBox _editor;
    private readonly AppBarButton _insertButton = new();
    private readonly AppBarButton _capabilitiesButton = new();
    private readonly AppBarButton _examplesButton = new();

    internal ContextMenuBinding(TextBox editor)
    {
      _editor = editor;
      TextCommandBarFlyout flyout = new();
      // The leading separator marks off the three added buttons from the other commands in the
      // flyout.
      flyout.SecondaryCommands.Add(new AppBarSeparator());
      flyout.SecondaryCommands.Add(_examplesButton);
      flyout.SecondaryCommands.Add(_insertButton);
      flyout.SecondaryCommands.Add(_capabilitiesButton);
      flyout.Opening += Flyout_Opening;
      _capabilitiesButton.Click += CapabilitiesButton_Click;
      editor.ContextFlyout = flyout;
    }

    private void Flyout_Opening(object? sender, object e)
    {
      // Labels are read on every opening, so a change to the editor's Language shows up the next
      // time the menu appears.
      MenuLabels labels = Labels(ResolveLanguage(_editor.Language));

      _examplesButton.Label = CalculatorExamples.Text(_editor.Language, CalculatorExamples.TextKey.Examples);
      _examplesButton.IsEnabled = !_editor.IsReadOnly;
      // Examples carry no caret offset, so the caret ends up after the inserted text.
      _examplesButton.Flyout = CalculatorExamples.Build(_editor, example => Insert(_editor, new InsertElement(example, example)));
      _insertButton.Label = labels.InsertElement;
      _insertButton.IsEnabled = !_editor.IsReadOnly;
      _insertButton.Flyout = BuildElementsFlyout(_editor);
      _capabilitiesButton.Label = labels.ViewCapabilities;
    }

    /// <summary>
    /// Static because it uses no binding state. As an async void event handler, it is not awaited
    /// by the caller.
    /// </summary>
    private static async void CapabilitiesButton_Click(object sender, RoutedEventArgs e)
    {
      await Windows.System.Launcher.LaunchUriAsync(new Uri(CapabilitiesUrl));
    }
  }

  private sealed record MenuLabels(string InsertElement, string ViewCapabilities);

  /// <summary>
  /// When CaretOffset is null, Insert places the caret after the whole inserted Text.
  /// </summary>
  private sealed record InsertElement(string Label, string Text, int? CaretOffset = null);
}
