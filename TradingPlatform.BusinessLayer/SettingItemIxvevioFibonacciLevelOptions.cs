using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.BusinessLayer
{
    /// <summary>The levels setting of a Fibonacci tool whose levels carry extensions (IxvevioFibonacciLevelOptions).</summary>
    public class SettingItemIxvevioFibonacciLevelOptions : SettingItemFibonacciLevelOptions
    {
        public SettingItemIxvevioFibonacciLevelOptions()
        { }

        public SettingItemIxvevioFibonacciLevelOptions(string name, List<FibonacciLevelOptions> value, int sortIndex = 0)
            : base(name, value, sortIndex)
        { }

        public override SettingItemType Type => SettingItemType.IxvevioFibonacciLevelOptions;
    }
}
