namespace TradingPlatform.BusinessLayer
{
    public partial class SettingItemSelectorLocalized
    {
        /// <summary>A selector holding one value (a value handed to a script's setting of the same name); its one item is that value.</summary>
        public SettingItemSelectorLocalized(string name, SelectItem value, int sortIndex = 0)
            : this(name, value, value == null ? new List<SelectItem>() : new List<SelectItem> { value }, sortIndex)
        { }
    }
}
