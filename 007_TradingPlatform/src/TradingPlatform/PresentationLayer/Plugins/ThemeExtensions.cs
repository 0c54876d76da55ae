using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Plugins;

/// <summary>
/// Provides extension methods for the <see cref="ITheme"/> interface.
/// </summary>
public static class ThemeExtensions
{
    /// <summary>
    /// Gets the setting item separator group information for the specified theme.
    /// </summary>
    /// <param name="theme">The theme to get separator group for.</param>
    /// <returns>The <see cref="SettingItemSeparatorGroup"/> instance, or null if theme type is not supported.</returns>
    public static SettingItemSeparatorGroup GetSeparatorGroup(this ITheme theme)
    {
        // Only Dark and Custom have a group; every other theme type yields null, so callers must
        // handle it.
        return theme.Type switch
        {
            ThemeType.Dark => new SettingItemSeparatorGroup(AllPluginResources.ANARI_DARK, 20),
            ThemeType.Custom => new SettingItemSeparatorGroup(AllPluginResources.ANARI_CUSTOM, 10),
            _ => null,
        };
    }
}
