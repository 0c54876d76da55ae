namespace TradingPlatform.BusinessLayer;

/// <summary>The localization service a text is asked through (007's simulation controls name it; the texts are the
/// keys themselves, as everywhere in this build).</summary>
public readonly struct LocalizationService
{
}

public static partial class loc
{
    public static LocalizationService LocalizationService => default;

    public static string _(string key, LocalizationService locService) => key;

    public static string _(string key, string comment, LocalizationService locService) => key;
}
