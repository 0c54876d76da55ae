using 너;
using 냣;
using 난;

namespace 냣
{
    using 난;
    using TradingPlatform.BusinessLayer;
    using loc = TradingPlatform.BusinessLayer.loc;

    /// <summary>
    /// Manages chart templates with settings persistence for Chart type.
    /// </summary>
    class ChartTemplateManager : GroupTemplateManager
    {
        /// <summary>
        /// Created lazily without locking, so the first use should come from a single thread.
        /// </summary>
        static ChartTemplateManager instance;

        /// <summary>
        /// Gets the notification header for chart templates.
        /// </summary>
        protected override string NotificationHeader => loc._(g.qf.넎낿(), null,
            g.qf.넎낒());

        /// <summary>
        /// Gets the settings group name managed by this manager.
        /// </summary>
        protected override string GroupName => g.qf.납낽();

        /// <summary>
        /// Gets the singleton instance of the chart template manager.
        /// </summary>
        internal static ChartTemplateManager Instance => instance ?? (instance = new ChartTemplateManager());
    }
}
