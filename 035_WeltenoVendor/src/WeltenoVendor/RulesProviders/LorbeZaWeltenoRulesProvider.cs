/*
 * Extends the general Welteno rule set by appending three licence rules, TPOCHART_PACKAGE,
 * DOMSURFACE_PACKAGE and VOLUMEANALYSIS_PACKAGE, each set to true.
 */
namespace WeltenoVendor.RulesProviders
{
    using System.Collections.Generic;
    using System.Threading;

    using TradingPlatform.BusinessLayer.Integration;

    /// <summary>
    /// LorbeZaWeltenoRulesProvider.
    /// </summary>
    /// <seealso cref="WeltenoVendor.RulesProviders.GeneralWeltenoRulesProvider" />
    internal class LorbeZaWeltenoRulesProvider : GeneralWeltenoRulesProvider
    {
        /// <summary>
        /// Gets the rules.
        /// </summary>
        /// <param name="token">The token.</param>
        /// <returns>IList&lt;MessageRule&gt;.</returns>
        public override IList<MessageRule> GetRules(CancellationToken token)
        {
            // The base method builds a new list on every call, so appending here changes no other
            // caller's rules.
            var result = base.GetRules(token);
            result.Add(new LicenceMessageRule() { Name = "TPOCHART_PACKAGE", Value = true });
            result.Add(new LicenceMessageRule() { Name = "DOMSURFACE_PACKAGE", Value = true });
            result.Add(new LicenceMessageRule() { Name = "VOLUMEANALYSIS_PACKAGE", Value = true });
            return result;
        }
    }
}
