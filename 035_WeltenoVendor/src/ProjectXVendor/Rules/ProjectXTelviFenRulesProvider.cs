using System.Collections.Generic;
using System.Threading;
using TradingPlatform.BusinessLayer.Integration;

namespace ProjectXVendor.Rules
{
    /// <summary>
    /// Adds one licence package rule on top of the default rules.
    /// </summary>
    class ProjectXTelviFenRulesProvider : ProjectXBaseRulesProvider
    {
        /// <summary>
        /// Creates and returns a list of connection rule.
        /// </summary>
        /// <returns>Message rules list.</returns>
        public override IList<MessageRule> GetRules(CancellationToken token)
        {
            // The base list must be fetched first, because the licence rule is appended to that
            // fresh list.
            var rules = base.GetRules(token);
            rules.Add(new LicenceMessageRule { Name = "ALLINONE_PACKAGE", Value = true });
            return rules;
        }
    }
}
