/*
 * Pushes a UI language onto a page's record tables, date pickers, editor cards and captioned pivot
 * items. Apply keeps the language in per-page state held weakly against the page. It hooks Loaded
 * once and also applies at once if the page is already loaded. Controls are found through
 * Descendants.
 */
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using Microsoft.UI.Xaml;
using Microsoft.UI.Xaml.Controls;
using TranslateX;

namespace Almanac;

public static class PagePresentation
{
    private static readonly ConditionalWeakTable<Page, State> States = new();
    private sealed class State { public LanguageX UiLanguage; public bool Hooked; }
    public static void Apply(Page page, LanguageX language)
    {
        var state = States.GetOrCreateValue(page);
        state.UiLanguage = language;
        // Hooked stops repeated Apply calls from adding more Loaded handlers; the handler reads
        // the shared state, so it uses the latest language.
        if(!state.Hooked){ state.Hooked=true; page.Loaded+=(_,_)=>ApplyLoaded(page,state); }
        if(page.IsLoaded) ApplyLoaded(page,state);
    }
    private static void ApplyLoaded(Page page, State state)
    {
        foreach(var table in page.Descendants().OfType<RecordTable>()) table.UiLanguage=state.UiLanguage;
        foreach(var calendar in page.Descendants().OfType<CalendarDatePicker>()) ValueControls.Apply(calendar,state.UiLanguage);
        foreach(var card in page.Descendants().OfType<EditorCard>()) card.UiLanguage=state.UiLanguage;
        // A Tag of "caption:" plus text marks a pivot item; the text after the 8-character prefix
        // is translated into its header.
        foreach(var item in page.Descendants().OfType<PivotItem>()) if(item.Tag is string tag && tag.StartsWith("caption:",System.StringComparison.Ordinal)) item.Header=KindergartenService.Translate(tag[8..],state.UiLanguage);
    }
    internal static IEnumerable<DependencyObject> Descendants(this DependencyObject parent)
    {
        IEnumerable<DependencyObject> children = parent switch
        {
            Page { Content: { } content } => new[] { content },
            Panel panel => panel.Children.Cast<DependencyObject>(),
            Border { Child: { } child } => new[] { child },
            ContentControl { Content: DependencyObject content } => new[] { content },
            ItemsControl items => items.Items.OfType<DependencyObject>(),
            _ => System.Array.Empty<DependencyObject>()
        };
        // Depth-first: each child is yielded before its own descendants.
        foreach (var child in children) { yield return child; foreach (var nested in child.Descendants()) yield return nested; }
    }
}
