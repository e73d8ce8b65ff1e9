/*
 * Shows a category page of module cards whose text is translated through
 * KindergartenService.Translate and whose flow direction follows the chosen language, and builds
 * identity cards for a child row held as a JObject. SchoolCategoryPage takes a
 * SchoolCategoryNavigation as its navigation parameter, stores it, hands its cards to ModuleCards
 * and then applies the language; later ApplyLanguage calls reuse the stored navigation. A clicked
 * card's key is passed up through the OpenRequested events of both classes. NativeChildIdentity
 * places a portrait beside the name and group and loads a base64 portrait when the image element
 * loads.
 */
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Navigation;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Linq;
using TranslateX;

namespace Almanac;

/// <summary>
/// Key is what click handlers report; Title and Description hold untranslated source text that is
/// translated for each language on display.
/// </summary>
public sealed record ModuleCard(string Key, string Title, string Description, string Glyph);
public sealed record SchoolCategoryNavigation(string Key, string Title, IReadOnlyList<ModuleCard> Cards, LanguageX Language);

public sealed class ModuleCards : GridView
{
    /// <summary>
    /// Keeps the untranslated cards so that every language change translates from the source text,
    /// not from text already translated.
    /// </summary>
    private IReadOnlyList<ModuleCard> _cards = Array.Empty<ModuleCard>();
    public event EventHandler<string> OpenRequested;
    public ModuleCards()
    {
        SelectionMode = ListViewSelectionMode.None;
        IsItemClickEnabled = true;
        HorizontalContentAlignment = HorizontalAlignment.Stretch;
        // The fixed 310 by 156 slots leave 20 pixels around the 290 by 136 grid of the item
        // template.
        ItemsPanel = (ItemsPanelTemplate)Microsoft.UI.Xaml.Markup.XamlReader.Load("<ItemsPanelTemplate xmlns='http://schemas.microsoft.com/winfx/2006/xaml/presentation'><ItemsWrapGrid Orientation='Horizontal' ItemWidth='310' ItemHeight='156'/></ItemsPanelTemplate>");
        ItemTemplate = (DataTemplate)Microsoft.UI.Xaml.Markup.XamlReader.Load("""
<DataTemplate xmlns="http://schemas.microsoft.com/winfx/2006/xaml/presentation">
  <Grid Padding="18" Width="290" Height="136">
    <Grid.RowDefinitions><RowDefinition Height="Auto"/><RowDefinition Height="*"/></Grid.RowDefinitions>
    <Grid ColumnSpacing="12">
      <Grid.ColumnDefinitions><ColumnDefinition Width="32"/><ColumnDefinition Width="*"/></Grid.ColumnDefinitions>
      <FontIcon Glyph="{Binding Glyph}" FontSize="24" Foreground="{ThemeResource AccentTextFillColorPrimaryBrush}"/>
      <TextBlock Grid.Column="1" Text="{Binding Title}" FontSize="18" FontWeight="SemiBold" TextWrapping="Wrap"/>
    </Grid>
    <TextBlock Grid.Row="1" Text="{Binding Description}" Margin="0,12,0,0" TextWrapping="Wrap"
               Foreground="{ThemeResource TextFillColorSecondaryBrush}"/>
  </Grid>
</DataTemplate>
""");
        ItemContainerStyle = (Style)Application.Current.Resources["AlmanacModuleCardStyle"];
        // Only ModuleCard items raise OpenRequested, and they pass the card's Key rather than its
        // translated title.
        ItemClick += (_, e) => { if (e.ClickedItem is ModuleCard card) OpenRequested?.Invoke(this, card.Key); };
    }
    /// <summary>
    /// The cards are stored first because ApplyLanguage builds ItemsSource from _cards.
    /// </summary>
    public void SetCards(IReadOnlyList<ModuleCard> cards, LanguageX language) { _cards = cards; ApplyLanguage(language); }
    /// <summary>
    /// Arapski switches to right-to-left and every other language to left-to-right. Each card is
    /// copied with `with`, so the stored cards keep their source text, and each call assigns a new
    /// array to ItemsSource.
    /// </summary>
    public void ApplyLanguage(LanguageX language) { FlowDirection = language == LanguageX.Arapski ? FlowDirection.RightToLeft : FlowDirection.LeftToRight; ItemsSource = _cards.Select(card => card with { Title = KindergartenService.Translate(card.Title, language), Description = KindergartenService.Translate(card.Description, language) }).ToArray(); }
}

public sealed partial class SchoolCategoryPage : Page
{
    private readonly TextBlock _heading = new() { FontSize = 28, FontWeight = Microsoft.UI.Text.FontWeights.SemiBold };
    private readonly TextBlock _description = new() { TextWrapping = TextWrapping.Wrap };
    private readonly ModuleCards _cards = new();
    /// <summary>
    /// Stays null until a SchoolCategoryNavigation parameter arrives; until then ApplyLanguage does
    /// nothing.
    /// </summary>
    private SchoolCategoryNavigation _navigation;
    public event EventHandler<string> OpenRequested;
    public SchoolCategoryPage()
    {
        InitializeComponent();
        var root = new StackPanel { Spacing = 18, Margin = new Thickness(24) };
        root.Children.Add(_heading); root.Children.Add(_description); root.Children.Add(_cards);
        Content = new ScrollViewer { Content = root };
        // Re-raises card clicks from the page, so the host only has to subscribe to the page.
        _cards.OpenRequested += (_, key) => OpenRequested?.Invoke(this, key);
    }
    protected override void OnNavigatedTo(NavigationEventArgs e)
    {
        base.OnNavigatedTo(e);
        // A null parameter or one of another type leaves the previous navigation and display
        // unchanged.
        if (e.Parameter is not SchoolCategoryNavigation navigation) return;
        _navigation = navigation;
        _cards.SetCards(navigation.Cards, navigation.Language);
        ApplyLanguage(navigation.Language);
    }
    public void ApplyLanguage(LanguageX language)
    {
        if (_navigation is null) return;
        _heading.Text = KindergartenService.Translate(_navigation.Title, language);
        _description.Text = KindergartenService.Translate("Избери функционалност за да ги прегледаш записите или да внесеш нови податоци.", language);
        FlowDirection = language == LanguageX.Arapski ? FlowDirection.RightToLeft : FlowDirection.LeftToRight;
        _cards.ApplyLanguage(language);
    }
}

internal static class NativeChildIdentity
{
    /// <summary>
    /// Wraps the identity layout in a fixed-width button and passes the translated constant label
    /// as the group text. The automation name is set to the child's name, so assistive tools read
    /// the name rather than the nested content.
    /// </summary>
    internal static Button CreateCard(JObject row, Func<string, string> t, Func<System.Threading.Tasks.Task<string>> localPhoto)
    {
        var button = new NativeWorkspacePage.HomeCardButton { Content = Create(row, t("Дете"), t, localPhoto), Width = 280, MinHeight = 100, Padding = new Thickness(14), CornerRadius = new CornerRadius(12), HorizontalContentAlignment = HorizontalAlignment.Stretch };
        Microsoft.UI.Xaml.Automation.AutomationProperties.SetName(button, Name(row));
        return button;
    }
    internal static FrameworkElement Create(JObject row, string group, Func<string, string> t, Func<System.Threading.Tasks.Task<string>> localPhoto = null, Func<System.Threading.Tasks.Task> editPhoto = null)
    {
        var root = new Grid { ColumnSpacing = 12 };
        root.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Auto });
        root.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });
        var portraitArea = new Grid { Width = 64, Height = 64 };
        var fallback = new FontIcon { Glyph = "\uE77B", FontSize = 30 };
        var photo = new Microsoft.UI.Xaml.Controls.Image { Stretch = Microsoft.UI.Xaml.Media.Stretch.UniformToFill };
        // The image is added after the fallback icon so it draws on top of it; the icon is
        // collapsed only after a photo has decoded.
        portraitArea.Children.Add(fallback); portraitArea.Children.Add(photo);
        // Without editPhoto the portrait is plain; otherwise it is wrapped in a button that awaits
        // editPhoto when clicked.
        if (editPhoto is null) root.Children.Add(portraitArea);
        else
        {
            var edit = new Button { Content = portraitArea, Padding = new Thickness(0) };
            Microsoft.UI.Xaml.Automation.AutomationProperties.SetName(edit, t("Избери слика"));
            ToolTipService.SetToolTip(edit, t("Избери слика"));
            edit.Click += async (_, _) => await editPhoto();
            root.Children.Add(edit);
        }
        var details = new StackPanel { Spacing = 6, VerticalAlignment = VerticalAlignment.Center };
        details.Children.Add(new TextBlock { Text = Name(row), FontSize = 18, TextWrapping = TextWrapping.Wrap });
        details.Children.Add(new TextBlock { Text = string.IsNullOrWhiteSpace(group) ? t("Без група") : group, TextWrapping = TextWrapping.Wrap });
        Grid.SetColumn(details, 1);
        root.Children.Add(details);
        Microsoft.UI.Xaml.Automation.AutomationProperties.SetName(photo, t("Слика на ученикот"));
        photo.Loaded += async (_, _) =>
        {
            // Loaded can fire again when the element re-enters the tree, and an image that already
            // has a Source is not loaded again.
            if (photo.Source is not null) return;
            try
            {
                // Prefers the result of localPhoto; when localPhoto is null or returns null, it
                // falls back to the photo fields stored on the row.
                string source = await (localPhoto?.Invoke() ?? System.Threading.Tasks.Task.FromResult<string>(null)) ?? SavedPortrait(row);
                // Sources longer than 2,000,000 characters are ignored and the fallback icon
                // stays.
                if (string.IsNullOrWhiteSpace(source) || source.Length > 2000000) return;
                // Drops everything up to the first comma, so for "data:image/png;base64,AAAA" only
                // "AAAA" is decoded; text without a comma is decoded whole.
                string encoded = source.Contains(',') ? source[(source.IndexOf(',') + 1)..] : source;
                using var stream = new Windows.Storage.Streams.InMemoryRandomAccessStream();
                using (var writer = new Windows.Storage.Streams.DataWriter(stream))
                {
                    writer.WriteBytes(Convert.FromBase64String(encoded));
                    // The stream is detached before the writer is disposed, so disposing the
                    // writer does not close the stream that is read next.
                    await writer.StoreAsync(); writer.DetachStream();
                }
                // Rewinds to the start so the bitmap reads the bytes from the beginning.
                stream.Seek(0);
                // Decodes at 128 pixels wide, twice the width of the 64-pixel portrait area.
                var bitmap = new Microsoft.UI.Xaml.Media.Imaging.BitmapImage { DecodePixelWidth = 128 };
                await bitmap.SetSourceAsync(stream);
                photo.Source = bitmap;
                fallback.Visibility = Visibility.Collapsed;
            }
            catch { photo.Source = null; }
        };
        return root;
    }
    /// <summary>
    /// Uses "photo" when it is non-empty and "profile_picture" otherwise; the result is null when
    /// the row has no fields.
    /// </summary>
    internal static string SavedPortrait(JObject row) { string value = row["fields"]?.Value<string>("photo"); return value is { Length: > 0 } ? value : row["fields"]?.Value<string>("profile_picture"); }
    /// <summary>
    /// Falls back to the title field, and then to an empty string, when neither name part has text.
    /// </summary>
    internal static string Name(JObject row) { string combined = FullName(row["fields"]); return string.IsNullOrWhiteSpace(combined) ? row["fields"]?.Value<string>("title") ?? "" : combined; }
    /// <summary>
    /// Trims both parts and drops blank ones, so first_name " X " with an empty last_name gives
    /// "X", while two present parts are joined with one space.
    /// </summary>
    internal static string FullName(JToken fields) => string.Join(" ", new[] { fields?.Value<string>("first_name")?.Trim(), fields?.Value<string>("last_name")?.Trim() }.Where(part => !string.IsNullOrWhiteSpace(part)));
}
