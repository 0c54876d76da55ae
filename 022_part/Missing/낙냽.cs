namespace 낙;

using TradingPlatform.BusinessLayer;

/// <summary>Reads order options from an order's additional parameters.</summary>
internal static class 낙냽
{
    /// <summary>The setting's name is a hidden string absent from the sources: a marker made from this reader's name.</summary>
    private static string TrailingDeltaSettingName => "{낙냽.냬}";

    /// <summary>The trailing delta in percent; 0 when the order carries none.</summary>
    public static double 냬(IList<SettingItem> additionalParameters)
        => additionalParameters?.GetValueOrDefault(0d, TrailingDeltaSettingName) ?? 0d;
}
