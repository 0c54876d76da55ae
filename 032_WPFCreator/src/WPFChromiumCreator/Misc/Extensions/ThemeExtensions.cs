/*
 * Maps a theme's type to one of three relative parent-folder paths; any other type value throws
 * SwitchExpressionException at runtime.
 */
using System;
using TradingPlatform.PresentationLayer.Plugins;

namespace WPFChromiumCreator.Misc.Extensions;

internal static class ThemeExtensions
{
    public static string GetParentFolder(this ITheme theme)
    {
        return theme.Type switch
        {
            ThemeType.System => "../../../themes",
            ThemeType.User => "../../../../../../settings/themes",
            ThemeType.Temp => "../../../../../../temp/themes"
        };
    }
}
