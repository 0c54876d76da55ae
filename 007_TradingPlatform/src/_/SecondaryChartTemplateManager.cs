namespace 냣
{
    using 난;
    using TradingPlatform.BusinessLayer;
    using loc = TradingPlatform.BusinessLayer.loc;

    /// <summary>
    /// Manages chart templates of a second settings group.
    /// </summary>
    class SecondaryChartTemplateManager : GroupTemplateManager
    {
        /// <summary>
        /// Created lazily without locking, so the first use should come from a single thread.
        /// </summary>
        static SecondaryChartTemplateManager instance;

        /// <summary>
        /// Gets the notification header for this template group.
        /// </summary>
        protected override string NotificationHeader => loc._(g.qf.넎낭(), null,
            g.qf.넎넌());

        /// <summary>
        /// Gets the settings group name managed by this manager.
        /// </summary>
        protected override string GroupName => g.qf.냂냲();

        /// <summary>
        /// Gets the singleton instance of this template manager.
        /// </summary>
        internal static SecondaryChartTemplateManager Instance => instance ?? (instance = new SecondaryChartTemplateManager());
    }
}
