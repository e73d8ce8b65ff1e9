/*
 * Shows a read-only catalog of sectors and their qualifications. Navigation passes a
 * SchoolModuleNavigation, and if the school's role may open the structure, the page localizes its
 * headings, rebuilds the sector list and rebinds the qualification table. Changing the selected
 * sector rebinds that table.
 */
using System.Linq;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using Microsoft.UI.Xaml.Navigation;
using TranslateX;

namespace Almanac;

public sealed partial class EducationCatalogPage : Page
{
    private LanguageX _language;
    public EducationCatalogPage() { InitializeComponent(); }
    protected override void OnNavigatedTo(NavigationEventArgs e)
    {
        base.OnNavigatedTo(e);
        // With a parameter of another type or a refused role, nothing is bound and both lists stay
        // empty.
        if (e.Parameter is not SchoolModuleNavigation navigation || !SchoolModuleAccess.CanOpenStructure(navigation.School.Role))
            return;
        ApplyLanguage(navigation.Language);
    }
    public void ApplyLanguage(LanguageX language)
    {
        PagePresentation.Apply(this, language);
        // Set before any T call, because T reads _language.
        _language = language;
        FlowDirection = language == LanguageX.Arapski ? FlowDirection.RightToLeft : FlowDirection.LeftToRight;
        HeadingText.Text = T("Струки и насоки");
        SectorsHeading.Text = T("Струки");
        QualificationsHeading.Text = T("Насоки / квалификации");
        CountText.Text = $"{SchoolCatalogService.Sectors.Count} {T("струки")} · {SchoolCatalogService.Qualifications.Count} {T("насоки")}";
        // Read before ItemsSource is replaced, so a language switch keeps the chosen sector;
        // otherwise the first one, or null if none exist.
        var previous = (SectorsList.SelectedItem as SectorItem)?.Value.Code;
        var sectors = SchoolCatalogService.Sectors.Select(item => new SectorItem(item, $"{item.Code} · {item.Name} · {SchoolCatalogService.QualificationsFor(item.Code).Count}")).ToList();
        SectorsList.ItemsSource = sectors;
        SectorsList.SelectedItem = sectors.FirstOrDefault(item => item.Value.Code == previous) ?? sectors.FirstOrDefault();
        BindQualifications();
    }
    private string T(string value) => KindergartenService.Translate(value, _language);
    private void SectorsList_SelectionChanged(object sender, SelectionChangedEventArgs e) => BindQualifications();
    private void BindQualifications()
    {
        // No selected sector clears the table; a null Code or Name shows as empty text.
        QualificationsList.ItemsSource = (SectorsList.SelectedItem as SectorItem)?.Value is { } sector
            ? SchoolCatalogService.QualificationsFor(sector.Code).Select(item => new TableRow(item.Code ?? "", item.Name ?? "", T("Ниво") + " " + item.Level)).ToList() : null;
    }
    /// <summary>
    /// ToString supplies the list's display text.
    /// </summary>
    private sealed record SectorItem(CatalogSector Value, string Label) { public override string ToString() => Label; }
}
