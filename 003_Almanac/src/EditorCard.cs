/*
 * A collapsed, full-width expander whose header is Caption translated into the UI language each
 * time that language is set.
 */
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using TranslateX;
namespace Almanac;
public sealed class EditorCard : Expander
{
    private LanguageX _language;
    public LanguageX UiLanguage { get=>_language; set{ _language=value; Header=KindergartenService.Translate(Caption,value);} }
    /// <summary>
    /// Changing Caption does not update Header until UiLanguage is set again.
    /// </summary>
    public string Caption { get; set; } = "Нов запис / уредување";
    public EditorCard()
    { HorizontalAlignment=HorizontalAlignment.Stretch; HorizontalContentAlignment=HorizontalAlignment.Stretch; IsExpanded=false; Loaded+=(_,_)=>UiLanguage=_language; }
}
