using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.BusinessLayer;

/// <summary>
/// A relation of a price setting to a symbol setting: when the symbol changes, the price's step and decimals become the
/// symbol's tick size and its precision.
/// </summary>
public class SymbolDependentProperty : SettingItemRelation
{
    public SymbolDependentProperty(IEnumerable<string> symbolSettingNames)
        : base((symbolSettingNames ?? Enumerable.Empty<string>()).ToDictionary(n => n, n => (IEnumerable<object>)Array.Empty<object>()), Update)
    { }

    private static bool Update(SettingItemRelationParameters parameters)
    {
        if (parameters.ChangedItem?.Value is not Symbol symbol || double.IsNaN(symbol.TickSize) || parameters.DependentItem is not SettingItemDouble price)
            return false;
        price.Increment = symbol.TickSize;
        price.DecimalPlaces = CoreMath.GetValuePrecision((decimal)symbol.TickSize);
        return true;
    }
}
