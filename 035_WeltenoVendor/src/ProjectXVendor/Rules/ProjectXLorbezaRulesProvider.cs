/*
 * Extends the default rules with three licence rules, each set to true, for the named TPO chart,
 * DOM surface and volume analysis packages.
 */
using System.Collections.Generic;
using System.Threading;
using TradingPlatform.BusinessLayer.Integration;

namespace ProjectXVendor.Rules
{
    class ProjectXLorbezaRulesProvider : ProjectXBaseRulesProvider
    {
        /// <summary>
        /// Creates and returns a list of connection rule.
        /// </summary>
        /// <returns>Message rules list.</returns>
        public override IList<MessageRule> GetRules(CancellationToken token)
        {
            // The base returns a new list on each call, so appending here leaves the base
            // provider's rules untouched.
            var rules = base.GetRules(token);
            rules.Add(new LicenceMessageRule { Name = "TPOCHART_PACKAGE", Value = true });
            rules.Add(new LicenceMessageRule { Name = "DOMSURFACE_PACKAGE", Value = true });
            rules.Add(new LicenceMessageRule { Name = "VOLUMEANALYSIS_PACKAGE", Value = true });
            // The result holds the ten base rules followed by these three licence rules, in that
            // order.
            return rules;
        }
    };
}
