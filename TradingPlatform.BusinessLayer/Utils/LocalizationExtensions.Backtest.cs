namespace TradingPlatform.BusinessLayer;

public static partial class LocalizationExtensions
{
    /// <summary>The text in the current language (046's backtest panel's name for it).</summary>
    public static string LocalizedS(this string key) => BusinessLayer.loc._(key);
}
