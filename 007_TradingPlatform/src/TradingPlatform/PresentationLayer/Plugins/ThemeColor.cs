namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// Describes basic theme color and give attribute for specific theme property.
    /// </summary>
    public enum ThemeColor
    {
        /// <summary>
        /// Primary back color for theme.
        /// </summary>
        [ThemeColorDescription("primaryBGColor", "Primary background", "General")]
        PrimaryBack,
        /// <summary>
        /// Secondary Back color for theme.
        /// </summary>
        [ThemeColorDescription("secondaryBGColor", "Secondary background", "General")]
        SecondaryBack,
        /// <summary>
        /// Middle back color for theme. <para/>
        /// May overlap the background of gaps between components or provide sufficient separation for components without explicit borders.<para/>
        /// The middle background color is ideal for use in layered UI elements, such as panels or cards, where it acts as an intermediary color between the primary and secondary background colors.<para/>
        /// By choosing a middle background color, designers can create a cohesive visual hierarchy, where components are visually distinct without the need for excessively bold or attention-grabbing colors.<para/>
        /// It helps maintain a balanced color scheme that ensures readability and legibility while providing a sense of visual separation between components.<para/>
        /// 
        /// </summary>
        /// <remarks>This constant was named <c>TETRIARY_BACK_COLOR</c> in the past. However, since <c>[TBU-150054]</c> it is intentionally changed.</remarks>
        [ThemeColorDescription("middleBGColor", "Middle background", "General")]
        MiddleBack,

        /// <summary>
        /// Primary border color for theme. <para/>
        /// Main purpose - mark borders of different components in the app with this color. <para/>
        /// At this moment it should be a one of the two of the most significant colors. because simple borders making overloaded visual perception of the app.
        /// </summary>
        [ThemeColorDescription("primaryBorderColor", "Primary border", "General")]
        PrimaryBorder,
        /// <summary>
        /// Secondary border color for theme. <para/>
        /// Main purpose - mark borders of different components in the app with this color. <para/>
        /// At this moment it should be a one of the two less significant colors. because simple borders making overloaded visual perception of the app.
        /// </summary>
        [ThemeColorDescription("secondaryBorderColor", "Secondary border", "General")]
        SecondaryBorder,
        /// <summary>
        /// Content/text/icons related color for theme. <para/>
        /// Main purpose - define a one of the primary colors for mostly all content text.<para/>
        /// </summary>
        [ThemeColorDescription("primaryTextColor", "Primary text", "Text")]
        PrimaryText,
        /// <summary>
        /// Secondary content/text/icons related color for theme <para/>
        /// 'Primary'/'Secondary' structure is used like to have an ability to define main/sub levels of content. <para/>
        /// </summary>
        [ThemeColorDescription("secondaryTextColor", "Secondary text", "Text")]
        SecondaryText,
        /// <summary>
        /// Active content/text/icons related color for theme <para/>
        /// Colors like <see cref="ActiveText"/> (high contrast colors) and normal ones (<see cref="PrimaryText"/>, <see cref="SecondaryText"/>) are used for use in
        /// different types of elements like like to have an ability to define main/sub levels of content <para/>
        /// </summary>
        [ThemeColorDescription("activeTextColor", "Active text", "Text")]
        ActiveText,
        /// <summary>
        /// Content/text/icons related color with higher contrast for theme <para/>
        /// Colors like <see cref="AccentText"/> (high contrast colors) and normal ones (<see cref="PrimaryText"/>, <see cref="SecondaryText"/>) are used for use in
        /// different types of elements like like to have an ability to define main/sub levels of content <para/>
        /// </summary>
        [ThemeColorDescription("accentTextColor", "Accent text", "Text")]
        AccentText,
        /// <summary>
        /// Disable content/text/icons related color for theme.<para/>
        /// It's 'disabled content-related' color.This should be used only for use in component disable states. <para/>
        /// The entire app should have disabled states that can be represented with this color.<para/>
        /// e.g. if you have disabled combo-box component that should have different content colors (text, icons, etc.)<para/>
        /// then use this color for primary content and <see cref="PrimaryText"/> for other small content like string contrast values near combo box.<para/>
        /// </summary>
        [ThemeColorDescription("disabledTextColor", "Disabled text", "Text")]
        DisabledText,
        /// <summary>
        /// Info color for theme.<para/>
        /// It's 'information' color. This should be used only for use in information states (do not use for content).
        /// The entire app should have ALL MAIN informational states that can be represented with this color.<para/>
        /// e.g. Tooltips, popups or context menu background etc.<para/>
        /// </summary>
        [ThemeColorDescription("infoColor", "Info", "States")]
        Info,
        /// <summary>
        /// Danger color for theme.<para/>
        /// It's 'danger' color. This should be used only for use in destructive states (do not use for content).
        /// The entire app should have ALL MAIN destructive states that can be represented with this color.<para/>
        /// e.g. Close/remove/remove all states represented by the components (buttons etc.).<para/>
        /// </summary>
        [ThemeColorDescription("dangerColor", "Danger", "States")]
        Danger,
        /// <summary>
        /// Warning color for theme.<para/>
        /// It's 'warning' color. This should be used only for use in warning states (do not use for content).
        /// The entire app should have ALL MAIN warning states that can be represented with this color.<para/>
        /// e.g. Warning blocks (trading related or system related) possible incorrect data inputted by the user.<para/>
        /// </summary>
        [ThemeColorDescription("warningColor", "Warning", "States")]
        Warning,
        /// <summary>
        /// Success color for theme.<para/>
        /// It's 'success' color. This should be used only for use in success/enabled states (do not use for content).
        /// The entire app should have ALL MAIN success/enabled states that can be represented with this color.<para/>
        /// e.g. Healthy/active/good/clean/etc. states represented by the components (or any other element).<para/>
        /// </summary>
        [ThemeColorDescription("successColor", "Success", "States")]
        Success,
        /// <summary>
        /// Hover version of <see cref="Success"/> color.
        /// </summary>
        [ThemeColorDescription("successHoverColor", "Success hover", "States")]
        SuccessHover,
        /// <summary>
        /// Accent color for theme.<para/>
        /// It's 'accent' color. This should be used only for use in accentual parts (do not use for content).
        /// The entire app should have ALL MAIN accentual parts that can be represented with this color.<para/>
        /// e.g. In Daylight app <see cref="Accent"/> is paired with the gradient and should be used with it.<para/>
        /// </summary>
        [ThemeColorDescription("accentColor", "Accent", "States")]
        Accent,
        /// <summary>
        /// Hover version of <see cref="Accent"/>.
        /// </summary>
        [ThemeColorDescription("accentHoverColor", "Accent hover", "States")]
        AccentHover,
        /// <summary>
        /// BUY_COLOR FOR BUY BUTTON (specific BUY trading action color)<para/>
        /// Buy color for theme. <para/>
        /// It's 'buy' color. This should be used only for use in buy elements (do not use for texts).
        /// The entire app should have ALL MAIN buy elements that can be represented with this color.<para/>
        /// e.g. DOM panel, buy button, etc.<para/>
        /// </summary>
        [ThemeColorDescription("buyColor", "Buy", "Trading")]
        Buy,
        /// <summary>
        /// Implementation of <see cref="Buy"/> on hover state.
        /// </summary>
        [ThemeColorDescription("buyColorHover", "Buy hover", "Trading")]
        BuyHover,
        /// <summary>
        /// Implementation of <see cref="Buy"/> on pressed/active state.
        /// </summary>
        [ThemeColorDescription("buyColorActive", "Buy active", "Trading")]
        BuyActive,
        /// <summary>
        /// SELL_COLOR FOR SELL BUTTON (specific SELL trading action color)<para/>
        /// Sell color for theme.<para/>
        /// It's 'sell' color. This should be used only for use in sell elements (do not use for texts).
        /// The entire app should have ALL MAIN sell elements that can be represented with this color.<para/>
        /// e.g. DOM panel, sell button, etc.<para/>
        /// </summary>
        [ThemeColorDescription("sellColor", "Sell", "Trading")]
        Sell,
        /// <summary>
        /// Hover version of sell color.
        /// </summary>
        [ThemeColorDescription("sellColorHover", "Sell hover", "Trading")]
        SellHover,
        /// <summary>
        /// Implementation of <see cref="Sell"/> on pressed/active state.
        /// </summary>
        [ThemeColorDescription("sellColorActive", "Sell active", "Trading")]
        SellActive,
        /// <summary>
        /// Warning status color for theme.<para/>
        /// This should be used only in left-bottom online status in app, fully anywhere else.<para/>
        /// It's yellow - used when we're trying to reconnect (when online indicator is unknown).<para/>
        /// </summary>
        [ThemeColorDescription("statusWarningColor", "Warning status", "Statuses")]
        WarningStatus,
        /// <summary>
        /// Active status color for theme.<para/>
        /// This should be used only in left-bottom online status in app, fully anywhere else.<para/>
        /// It's green - used when we're already online.
        /// </summary>
        [ThemeColorDescription("statusActiveColor", "Active status", "Statuses")]
        ActiveStatus,
        /// <summary>
        /// Context menu background color for theme.<para/>
        /// </summary>
        [ThemeColorDescription("contextMenuBGColor", "Context menu background", "Context menu")]
        ContextMenuBack,
        /// <summary>
        /// Context menu hover background color for theme.<para/>
        /// </summary>
        [ThemeColorDescription("contextMenuBGHoverColor", "Context menu background hover", "Context menu")]
        ContextMenuBackHover,
        /// <summary>
        /// Context menu text color for theme.<para/>
        /// </summary>
        [ThemeColorDescription("contextMenuTextColor", "Context menu text", "Context menu")]
        ContextMenuText,
        /// <summary>
        /// Context menu disabled text color for theme.<para/>
        /// </summary>
        [ThemeColorDescription("contextMenuTextDisabledColor", "Context menu disabled text", "Context menu")]
        ContextMenuDisabledText,
        /// <summary>
        /// Window background color for theme.<para/>
        /// </summary>
        [ThemeColorDescription("windowBGColor", "Window background", "Window")]
        WindowBack,
        /// <summary>
        /// External border color for theme.<para/>
        /// </summary>
        [ThemeColorDescription("windowBorderExternalColor", "Window external border", "Window")]
        WindowExternalBorder,
        /// <summary>
        /// Internal border color for theme.<para/>
        /// </summary>
        [ThemeColorDescription("windowBorderInternalColor", "Window internal border", "Window")]
        WindowInternalBorder,
        /// <summary>
        /// Focused border color for theme.<para/>
        /// </summary>
        [ThemeColorDescription("windowBorderFocusedColor", "Window focused border", "Window")]
        WindowFocusedBorder,
        /// <summary>
        /// Link #1 color for theme.<para/>
        /// </summary>
        [ThemeColorDescription("link1Color", "Link #1 color", "Linking")]
        Link1,
        /// <summary>
        /// Link #2 color for theme.<para/>
        /// </summary>
        [ThemeColorDescription("link2Color", "Link #2 color", "Linking")]
        Link2,
        /// <summary>
        /// Link #3 color for theme.<para/>
        /// </summary>
        [ThemeColorDescription("link3Color", "Link #3 color", "Linking")]
        Link3,
        /// <summary>
        /// Link #4 color for theme.<para/>
        /// </summary>
        [ThemeColorDescription("link4Color", "Link #4 color", "Linking")]
        Link4,
        /// <summary>
        /// Link #5 color for theme.<para/>
        /// </summary>
        [ThemeColorDescription("link5Color", "Link #5 color", "Linking")]
        Link5,
        #region Categories

        /// <summary>
        /// Color for templates category
        /// </summary>
        [ThemeColorDescription("panelsBinds", "Templates category", "Categories")]
        TemplatesCategory,

        /// <summary>
        /// Color for market analytics category
        /// </summary>
        [ThemeColorDescription("panelsAnalytics", "Analytics category", "Categories")]
        AnalyticsCategory,

        /// <summary>
        /// Color for trading category
        /// </summary>
        [ThemeColorDescription("panelsTrading", "Trading category", "Categories")]
        TradingCategory,

        /// <summary>
        /// Color for portfolio category
        /// </summary>
        [ThemeColorDescription("panelsPortfolio", "Portfolio category", "Categories")]
        PortfolioCategory,

        /// <summary>
        /// Color for informational category
        /// </summary>
        [ThemeColorDescription("panelsInformational", "Informational category", "Categories")]
        InformationalCategory,

        /// <summary>
        /// Color for misc category
        /// </summary>
        [ThemeColorDescription("panelsMisc", "Misc category", "Categories")]
        MiscCategory,
        #endregion,
        AccentColor,
        AccentHoverColor,
        AccentTextColor,
        ActiveStatusColor,
        ActiveTextColor,
        AnalyticsCategoryColor,
        BuyActiveColor,
        BuyColor,
        BuyHoverColor,
        ContextMenuBackColor,
        ContextMenuBackHoverColor,
        ContextMenuDisabledTextColor,
        ContextMenuTextColor,
        DangerColor,
        DisabledTextColor,
        InfoColor,
        InformationalCategoryColor,
        Link1Color,
        Link2Color,
        Link3Color,
        Link4Color,
        Link5Color,
        MiddleBackColor,
        MiscCategoryColor,
        PortfolioCategoryColor,
        PrimaryBackColor,
        PrimaryBorderColor,
        PrimaryTextColor,
        SecondaryBackColor,
        SecondaryBorderColor,
        SecondaryTextColor,
        SellActiveColor,
        SellColor,
        SellHoverColor,
        SuccessColor,
        SuccessHoverColor,
        TemplatesCategoryColor,
        TradingCategoryColor,
        WarningColor,
        WarningStatusColor,
        WindowBackColor,
        WindowExternalBorderColor,
        WindowFocusedBorderColor,
        WindowInternalBorderColor,
    }

    /// <summary>
    /// Describes app basic platform themes.
    /// </summary>
    public enum ThemeType
    {
        /// <summary>
        /// The color theme is a built-in theme.
        /// </summary>
        Default,
        /// <summary>
        /// The color theme is defined by a user.
        /// </summary>
        Custom,
        /// <summary>
        /// The color theme is temporary and is not stored in memory.
        /// </summary>
        Temporary,
        BuiltIn,
        Dark,
        LIGHT,
        Predefined,
        Standard,
        System,
        Temp,
        User,
        UserCreated,
    }
}
