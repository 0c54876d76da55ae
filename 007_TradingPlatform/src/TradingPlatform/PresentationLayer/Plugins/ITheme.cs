using System;
using System.Drawing;

namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// This interface is provide access to theme property.
    /// </summary>
    public interface ITheme: IDisposable, IComparable
    {
        /// <summary>
        /// The display name of this theme.
        /// </summary>
        string Name { get; }

        /// <summary>
        /// Specifies the type of the theme. <see cref="ThemeType"/>
        /// </summary>
        ThemeType Type { get; }

        /// <summary>
        /// Gets link from wich theme was installed. Only for <see cref="ThemeType.Custom"/> themes.
        /// </summary>
        string[] Urls { get; }

        /// <summary>
        /// This method is return theme color container for working with theme colors.
        /// </summary>
        /// <returns>Return theme color container instance.</returns>
        IThemeColorsContainer GetColorsContainer();

        /// <summary>
        /// This is primary back color for use in theme.
        /// </summary>
        Color PrimaryBackColor { get; }

        /// <summary>
        /// This is secondary back color for use in theme.
        /// </summary>
        Color SecondaryBackColor { get; }

        /// <summary>
        /// This color is used instead of <see cref="PrimaryBackColor"/> and <see cref="SecondaryBackColor"/> when you have layered elements, e.g. in Settings menu.
        /// </summary>
        /// <remarks>This property was named <c>TertiaryBackColor</c> in the past. However, since <c>[TBU-150054]</c> it is intentionally changed.</remarks>
        Color MiddleBackColor { get; }

        /// <summary>
        /// This is primary border color for use in theme.
        /// </summary>
        Color PrimaryBorderColor { get; }

        /// <summary>
        /// This is secondary border color for use in theme.
        /// </summary>
        Color SecondaryBorderColor { get; }

        /// <summary>
        /// Content/text/icons related color for use in theme.
        /// </summary>
        Color PrimaryTextColor { get; }

        /// <summary>
        /// Secondary content/text/icons related color for use in theme.
        /// </summary>
        Color SecondaryTextColor { get; }

        /// <summary>
        /// Active content/text/icons related color for use in theme.
        /// </summary>
        Color ActiveTextColor { get; }

        /// <summary>
        /// Content/text/icons related color with higher contrast for use in theme.
        /// </summary>
        Color AccentTextColor { get; }

        /// <summary>
        /// This is 'disabled content/text/icons related color'. Use this color for use or items in disabled state.
        /// For example, if you have disabled combo-box/button/link etc. then use this color for their text and icons.
        /// </summary>
        Color DisabledTextColor { get; }

        /// <summary>
        /// This is 'info' color. This color used for use in information states.
        /// </summary>
        Color InfoColor { get; }

        /// <summary>
        /// This is 'danger' color. This color used for use in destructive states.
        /// </summary>
        Color DangerColor { get; }

        /// <summary>
        /// This is 'warning' color. This color used for use in warning states.
        /// </summary>
        Color WarningColor { get; }

        /// <summary>
        /// This is 'success' color. This color used for use in success/enabled states.
        /// </summary>
        Color SuccessColor { get; }

        /// <summary>
        /// Hover version of <see cref="SuccessColor"/>.
        /// </summary>
        Color SuccessHoverColor { get; }

        /// <summary>
        /// This is 'accent' color. This color is used for use in accentual parts.
        /// </summary>
        Color AccentColor { get; }

        /// <summary>
        /// Hover version of <see cref="AccentColor"/>.
        /// </summary>
        Color AccentHoverColor { get; }

        /// <summary>
        /// COLOR FOR BUY BUTTON (specific Buy trading action color)
        /// This is buy color. This color is used for use in buy elements (buy button, dom panel highlighting etc.).
        /// </summary>
        Color BuyColor { get; }

        /// <summary>
        /// This is buy hover color. This color is used for hover version of buy element.
        /// </summary>
        Color BuyHoverColor { get; }

        /// <summary>
        /// This is buy active color. This color is used for states like <c>pressed/down, active, toggled on</c> versions of buy elements.
        /// </summary>
        Color BuyActiveColor { get; }

        /// <summary>
        /// COLOR FOR SELL BUTTON (specific Sell trading action color)
        /// This is sell color. This color is used for use in sell elements (sell button, dom panel highlighting etc.).
        /// </summary>
        Color SellColor { get; }

        /// <summary>
        /// This is sell hover color. This color is used for hover version of sell element.
        /// </summary>
        Color SellHoverColor { get; }

        /// <summary>
        /// This is sell active color. This color is used for states like <c>pressed/down, active, toggled on</c> versions of sell elements.
        /// </summary>
        Color SellActiveColor { get; }

        /// <summary>
        /// This is status warning color. This color used for unknown (warning) online status. E.g. when connection doesnt call but its in waiting process.
        /// </summary>
        Color WarningStatusColor { get; }

        /// <summary>
        /// This is active status color. This color is used for active online status. E.g. when connection is active.
        /// </summary>
        Color ActiveStatusColor { get; }

        /// <summary>
        /// Background of the top level context/dropdown menu and submenus.
        /// </summary>
        Color ContextMenuBackColor { get; }

        /// <summary>
        /// Background hover of unselected or disabled top level context/dropdown menu items and submenus.
        /// Specified by 'panels' section in theme file.
        /// </summary>
        Color ContextMenuBackHoverColor { get; }

        /// <summary>
        /// Menu item text which is the primary element in context/dropdown menus.
        /// </summary>
        Color ContextMenuTextColor { get; }

        /// <summary>
        /// Disabled menu item text.
        /// </summary>
        Color ContextMenuDisabledTextColor { get; }

        /// <summary>
        /// The background color of a window.
        /// </summary>
        Color WindowBackColor { get; }

        /// <summary>
        /// The border color outside of a window.
        /// </summary>
        Color WindowExternalBorderColor { get; }

        /// <summary>
        /// The border color inside of a window.
        /// </summary>
        Color WindowInternalBorderColor { get; }

        /// <summary>
        /// The border color of a window when it is focused or selected.
        /// </summary>
        Color WindowFocusedBorderColor { get; }

        /// <summary>
        /// Link #1 color for use in theme.
        /// </summary>
        Color Link1Color { get; }

        /// <summary>
        /// Link #2 color for use in theme.
        /// </summary>
        Color Link2Color { get; }

        /// <summary>
        /// Link #3 color for use in theme.
        /// </summary>
        Color Link3Color { get; }

        /// <summary>
        /// Link #4 color for use in theme.
        /// </summary>
        Color Link4Color { get; }

        /// <summary>
        /// Link #5 color for use in theme.
        /// </summary>
        Color Link5Color { get; }
        #region Categories

        /// <summary>
        /// Color of templates category.
        /// </summary>
        Color TemplatesCategoryColor { get; }

        /// <summary>
        /// Color of market analytics category.
        /// </summary>
        Color AnalyticsCategoryColor { get; }

        /// <summary>
        /// Color of trading category.
        /// </summary>
        Color TradingCategoryColor { get; }

        /// <summary>
        /// Color of portfolio category.
        /// </summary>
        Color PortfolioCategoryColor { get; }

        /// <summary>
        /// Color of informational category.
        /// </summary>
        Color InformationalCategoryColor { get; }

        /// <summary>
        /// Color of misc category.
        /// </summary>
        Color MiscCategoryColor { get; }

        #endregion
    }
}
