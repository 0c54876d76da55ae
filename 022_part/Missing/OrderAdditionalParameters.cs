namespace 낙;

using TradingPlatform.BusinessLayer;

/// <summary>Reads order options from an order's additional parameters.</summary>
internal static class OrderAdditionalParameters
{
    /// <summary>The setting's name is a hidden string absent from the sources: a marker made from this reader's name.</summary>
    private static string TrailingDeltaSettingName => "{낙냽.냬}";

    /// <summary>The trailing delta in percent; 0 when the order carries none.</summary>
    public static double 냬(IList<SettingItem> additionalParameters)
        => additionalParameters?.GetValueOrDefault(0d, TrailingDeltaSettingName) ?? 0d;

    // Futures: the futures order options. Those the part's OrderSettingsExtensions reads are joined to it; the
    // others' setting names are hidden strings absent from the sources (markers made from the reader's name).

    /// <summary>Open or reduce-only (the reduce-only radio).</summary>
    public static ReduceOnlyMode 낭(IList<SettingItem> additionalParameters) => additionalParameters?.GetReduceOnly() ?? 0;

    /// <summary>The price a stop triggers on (last or mark price).</summary>
    public static string 넌(IList<SettingItem> additionalParameters) => additionalParameters?.GetTriggerPrice();

    /// <summary>The trailing stop's callback rate.</summary>
    public static double 낰(IList<SettingItem> additionalParameters) => additionalParameters?.GetCallbackRate() ?? 0d;

    /// <summary>The trailing stop's activation price; 0 when the order carries none.</summary>
    public static double 냎(IList<SettingItem> additionalParameters)
        => additionalParameters?.GetValueOrDefault(0d, "{낙냽.냎}") ?? 0d;

    /// <summary>Whether the order lives until its expiration time (good till date).</summary>
    public static bool 낒(IList<SettingItem> additionalParameters)
        => additionalParameters?.GetValueOrDefault(false, "{낙냽.낒}") ?? false;

    // Margin: the margin order's options, under the setting names the margin balance calculator tells them by.

    /// <summary>The margin type (cross or isolated).</summary>
    public static string 냯(IList<SettingItem> additionalParameters) => additionalParameters?.GetValueOrDefault<string>(null, a.co.낒냍());

    /// <summary>The side effect (borrow or repay with the order).</summary>
    public static string 냶(IList<SettingItem> additionalParameters) => additionalParameters?.GetValueOrDefault<string>(null, a.co.낒낖());
}
