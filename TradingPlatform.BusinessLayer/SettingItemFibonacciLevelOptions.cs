using System.Drawing;
using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.BusinessLayer;

/// <summary>
/// A setting whose value is the list of a Fibonacci tool's levels; its editor steps level values by Increment and
/// shows them with DecimalPlaces, and gives new levels the DefaultFont.
/// </summary>
public class SettingItemFibonacciLevelOptions : SettingItem
{
    public decimal Increment { get; set; } = 0.001m;
    public int DecimalPlaces { get; set; } = 3;
    public Font DefaultFont { get; set; }

    public SettingItemFibonacciLevelOptions()
    { }

    public SettingItemFibonacciLevelOptions(string name, List<FibonacciLevelOptions> value, int sortIndex = 0)
        : base(name, value, sortIndex)
    { }

    public override SettingItemType Type => SettingItemType.FibonacciLevelOptions;

    protected override bool IsValueTypeValid(object value) => value is null or List<FibonacciLevelOptions>;
}
