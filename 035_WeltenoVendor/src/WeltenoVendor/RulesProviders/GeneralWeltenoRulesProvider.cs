namespace WeltenoVendor.RulesProviders
{
	using System.Collections.Generic;
	using System.Threading;
	using TradingPlatform.BusinessLayer.Integration;

	/// <summary>
	/// The Rules Provider for the WeltenoVendor.
	/// </summary>
	internal class GeneralWeltenoRulesProvider : IWeltenoRulesProvider
    {

        /// <summary>
        /// Gets or sets a value indicating whether [aggregated level2].
        /// </summary>
        /// <value><c>true</c> if [aggregated level2]; otherwise, <c>false</c>.</value>
        public bool AggregatedLevel2 { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether [add all in one rule].
        /// </summary>
        /// <value><c>true</c> if [add all in one rule]; otherwise, <c>false</c>.</value>
        public bool AddAllInOneRule { get; set; }

        /// <summary>
        /// Gets the rules.
        /// </summary>
        /// <param name="token">The token.</param>
        /// <returns>IList&lt;MessageRule&gt;.</returns>
        public virtual IList<MessageRule> GetRules(CancellationToken token)
        {
            // A new list is built on each call, so a subclass may add to it without affecting
            // other callers. LEVEL2_IS_AGGREGATED reads AggregatedLevel2 at call time, so set that
            // property before calling. AddAllInOneRule is not read here.
            var result = new List<MessageRule>()
            {
                new MessageRule() {Name = "Allow partial close position", Value = false},
                new MessageRule() {Name = "Allow SL Trailing", Value = true},
                new MessageRule() {Name = "ALLOW_MULTI_SL_TP", Value = true},
                new MessageRule() {Name = "Allow change to market", Value = true},
                new MessageRule() {Name = "Allow Link OCO", Value = true},
                new MessageRule() {Name = "Allow group orders", Value = true},
                new MessageRule() {Name = "Allow New OCO", Value = true},
                new MessageRule() {Name = "DEFAULT_SHOW_STRIKES_COUNT", Value = 16},
                new MessageRule() {Name = "LEVEL2_HAS_IMPLIED_SIZE", Value = true},
                new MessageRule() {Name = "PLACE_ORDER_TRADING_OPERATION_HAS_ORDER_ID", Value = true},
                new MessageRule() {Name = "LEVEL2_IS_AGGREGATED", Value = AggregatedLevel2},
                new MessageRule() {Name = "ALLOW_VOLUME_ANALYSIS_FROM_TICK_HISTORY", Value = false}
            };
            return result;
        }
    }

}
