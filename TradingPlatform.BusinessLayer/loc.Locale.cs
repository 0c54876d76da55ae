using System.Globalization;

namespace TradingPlatform.BusinessLayer;

public static partial class loc
{
    /// <summary>The language the texts are shown in (the user interface's culture).</summary>
    public static CultureInfo CurrentCulture { get; private set; } = CultureInfo.CurrentUICulture;

    /// <summary>The user interface's language changed (the texts are to be shown anew).</summary>
    public static event Action LocaleChanged;

    /// <summary>Starts the program's texts in the user interface's language (no translation tables here: each key is its own text).</summary>
    public static void InitializeCoreLocalizer()
    {
        CurrentCulture = CultureInfo.CurrentUICulture;
    }

    /// <summary>Takes the user interface's new language and tells the listeners.</summary>
    public static void OnLocaleChanged()
    {
        CurrentCulture = CultureInfo.CurrentUICulture;
        LocaleChanged?.Invoke();
    }
}
