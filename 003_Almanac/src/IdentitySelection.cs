/*
 * Ties each ComboBox to one identity contract (a scope, a module and whether it lists periods) and
 * keeps a typed identity object on every item, so a selection can be checked against that contract
 * when it is read back. The first Bind, made by ExpectEntity, ExpectPeriod or any item factory,
 * stores the contract in the combo's Resources, and every later Bind must match it or throw. Value
 * and Matches then read the contract and the item's object back together.
 */
using Newtonsoft.Json.Linq;

using Microsoft.UI.Xaml.Controls;
using Primitives = Microsoft.UI.Xaml.Controls.Primitives;

namespace Almanac;

internal static class IdentitySelection
{
    /// <summary>
    /// Resource keys under which the combo's Selection contract and each item's typed identity
    /// object are stored.
    /// </summary>
    private const string ContractKey = "Almanac.IdentitySelection.Contract";
    private const string ValueKey = "Almanac.IdentitySelection.Value";

    /// <summary>
    /// Returns null both when the key is absent and when the stored object is not a T, so callers
    /// test presence and type in one pattern.
    /// </summary>
    private static T? Metadata<T>(Microsoft.UI.Xaml.FrameworkElement element, string key) where T : class
        => element.Resources.TryGetValue(key, out var value) ? value as T : null;

    private static void Bind(ComboBox combo, IdentityScope scope, string module, bool period = false)
    {
        if (Metadata<Selection>(combo, ContractKey) is { } existing)
        {
            // A combo is selected from the scope and module it was created for.
            // Rebinding it is a cross-contract mistake, never a recoverable state.
            if (!existing.Scope.SameScope(scope) || existing.Module != module || existing.Period != period)
                throw new AlmanacIdentityException(false);
            // A matching rebind does nothing, which lets each item factory call Bind for every
            // item it creates.
            return;
        }

        combo.Resources[ContractKey] = new Selection(scope, module, period);
    }

    internal static void ExpectEntity(ComboBox combo, IdentityScope scope, string module)
        => Bind(combo, scope, module);

    internal static void ExpectPeriod(ComboBox combo, IdentityScope scope)
        => Bind(combo, scope, PeriodReference.Resource(scope), period: true);

    internal static ComboBoxItem Entity(ComboBox combo, IdentityScope scope, string module, JObject row, object label)
    {
        // The row is validated before its id is read or the combo is bound, so a rejected row
        // leaves the combo's contract unchanged.
        AlmanacIdentityContract.ValidateRows(scope, module, [row]);
        var id = EntityId.Read(scope, module, row["id"]);
        Bind(combo, scope, module);
        return new ComboBoxItem
        {
            Content = label,
            Tag = id.WireValue,
            Resources = { [ValueKey] = id },
        };
    }

    internal static ComboBoxItem Period(ComboBox combo, IdentityScope scope, JObject row, object label)
    {
        var period = PeriodReference.Read(scope, row);
        Bind(combo, scope, period.Entity.Module, period: true);
        return new ComboBoxItem
        {
            Content = label,
            Tag = period.WireName,
            Resources = { [ValueKey] = period },
        };
    }

    internal static ComboBoxItem HistoricalPeriod(ComboBox combo, IdentityScope scope, string name)
    {
        Bind(combo, scope, PeriodReference.Resource(scope), period: true);
        // The item is disabled, so the user cannot pick this historical name from the list.
        return new ComboBoxItem
        {
            Content = name,
            Tag = name,
            IsEnabled = false,
            Resources = { [ValueKey] = new LegacyEntityReference(scope, PeriodReference.Resource(scope), name) },
        };
    }

    internal static ComboBoxItem Option(ComboBox combo, string value, object label)
    {
        // An empty value, or a combo with no contract, yields a plain item with only a Tag;
        // otherwise the value becomes an entity id through Entity, and a period combo throws
        // instead.
        if (Metadata<Selection>(combo, ContractKey) is { } selection && value != "")
        {
            if (selection.Period)
                throw new AlmanacIdentityException(false);
            return Entity(combo, selection.Scope, selection.Module, new JObject { ["id"] = value }, label);
        }
        return new ComboBoxItem { Content = label, Tag = value };
    }

    internal static string Value(ComboBox combo)
    {
        if (combo.SelectedItem is not ComboBoxItem item) return "";
        var raw = item.Tag?.ToString() ?? "";
        // Unbound combos and empty tags return the raw tag; for a bound combo the item's stored
        // object is checked against the contract, and a non-empty tag with no matching object
        // throws.
        if (Metadata<Selection>(combo, ContractKey) is not { } selection || raw == "") return raw;

        if (Metadata<EntityId>(item, ValueKey) is { } id)
        {
            id.RequireScope(selection.Scope, selection.Module);
            return id.WireValue;
        }
        if (Metadata<PeriodReference>(item, ValueKey) is { } period)
        {
            period.Entity.RequireScope(selection.Scope, selection.Module);
            return period.WireName;
        }
        if (Metadata<LegacyEntityReference>(item, ValueKey) is { } legacy
            && legacy.Scope.SameScope(selection.Scope)
            && legacy.Module == selection.Module)
            return legacy.DisplayText;

        throw new AlmanacIdentityException(false);
    }

    /// <summary>
    /// Bound entity combos compare through IdentifierNumber.Same; unbound combos and period combos
    /// need the tag to equal the value exactly.
    /// </summary>
    internal static bool Matches(ComboBox combo, ComboBoxItem item, string value)
        => Metadata<Selection>(combo, ContractKey) is { Period: false }
            ? IdentifierNumber.Same(item.Tag?.ToString(), value)
            : item.Tag?.ToString() == value;

    private sealed record Selection(IdentityScope Scope, string Module, bool Period);
}
