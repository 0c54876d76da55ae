using System.ComponentModel;

namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// Determines the type of plugin group.
    /// </summary>
    public enum PluginGroup
    {
        /// <summary>
        /// Templates tree node.
        /// </summary>
        [Description("Templates")]
        Templates,
        /// <summary>
        /// Analytics tree node.
        /// </summary>
        [Description("Analytics")]
        Analytics,
        /// <summary>
        /// Trading tree node.
        /// </summary>
        [Description("Trading")]
        Trading,
        /// <summary>
        /// Portfolio tree node.
        /// </summary>
        [Description("Portfolio")]
        Portfolio,
        /// <summary>
        /// Information tree node.
        /// </summary>
        [Description("Informational")]
        Informational,
        /// <summary>
        /// Uncatecorized tree node.
        /// </summary>
        [Description("Misc")]
        Misc,
        /// <summary>
        /// Market data plugins.
        /// </summary>
        [Description("Market")]
        Market,
        /// <summary>
        /// No group. Hidden.
        /// </summary>
        [Description("Hidden")]
        Hidden = 99,
        Analytic,
        Builtin,
        ChartPanel,
        Charts,
        Common,
        CustomTemplates,
        DepthOfMarket,
        Derivatives,
        Financial,
        General,
        History,
        Info,
        Information,
        InformationalPanels,
        Instruments,
        Lists,
        MiscellaneousPanels,
        Monitoring,
        News,
        Other,
        Panel,
        Panels,
        Reports,
        Risk,
        Screen,
        Screens,
        Services,
        Support,
        Symbols,
        System,
        Tool,
        TradingOperations,
        TradingPlatform,
        Utility,
        Utils,
        Miscellaneous,
    }
}
