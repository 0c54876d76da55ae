namespace OptionAnalyticsPanel.AdditionalScreens.Strategies
{
    /// <summary>
    /// Implements base option strategy
    /// </summary>
    internal abstract partial class OptionAnalyticsStrategyBase
    {
        #region Constants

        /// <summary>
        /// These strings serve as dictionary keys in OptionAnalyticsStrategyManager and as
        /// GroupName values, so changing one changes the group a strategy is filed under.
        /// </summary>
        public const string UP_TRENG_GROUP = "Up trend";
        public const string DOWN_TRENG_GROUP = "Down trend";
        public const string VOLATILITY_BASED_TRENG_GROUP = "Volatility based";
        public const string ARBITRAGE_GROUP = "Arbitrage";
        public const string CUSTOM_GROUP = "Custom";
        /// <summary>
        /// GroupName is the only place a strategy's group is stored.
        /// </summary>
        public const string HIDDEN_GROUP = "Hidden";

        #endregion
        /// <summary>
        /// Strategy name
        /// </summary>
        public abstract string Name { get; }
        /// <summary>
        /// Strategy structure
        /// </summary>
        public abstract OptionStrategyStructure Structure { get; }
        /// <summary>
        /// Strategy group name
        /// </summary>
        public virtual string GroupName { get; protected set; }
        /// <summary>
        /// Strategy description
        /// </summary>
        public virtual string Description { get; protected set; }
        /// <summary>
        /// Path to image raletive the /bin folder
        /// </summary>
        /// <remarks>
        /// For example: "Files/Images/aggressive_buy_round.png" 
        /// </remarks>
        public virtual string RelativeImagePath { get; protected set; }
        /// <summary>
        /// Initializes a new instance of the option analytics strategy base class
        /// </summary>
        public OptionAnalyticsStrategyBase()
        {
            // Strategies that do not set GroupName fall into the Custom group; Description starts
            // empty rather than null.
            this.GroupName = CUSTOM_GROUP;
            this.Description = string.Empty;
        }
        /// <summary>
        /// Creates an exact copy of this strategy object
        /// </summary>
        public abstract OptionAnalyticsStrategyBase Clone();
    }
}
