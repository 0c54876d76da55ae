namespace TradingPlatform.BusinessLayer;

public static partial class loc
{
    /// <summary>A text with its translator's comment and a numbered localization group (the forward curve plates' menu);
    /// shown as written (no tables here).</summary>
    public static string _(string key, string comment, int localizationGroup) => key;
}
