namespace TradingPlatform.BusinessLayer;

public static partial class loc
{
    /// <summary>The settings screen's "view" group key (046's DOM trader panel opens its settings there): a marker.</summary>
    public const string View = "{loc.View}";
}
