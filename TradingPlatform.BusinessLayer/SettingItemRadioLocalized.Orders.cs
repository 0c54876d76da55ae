namespace TradingPlatform.BusinessLayer;

public partial class SettingItemRadioLocalized
{
    /// <summary>A choice fixed to one item (the watchlist's order-entry buttons pass the side this way).</summary>
    public SettingItemRadioLocalized(string name, SelectItem value)
        : this(name, value, new List<SelectItem> { value })
    { }
}
