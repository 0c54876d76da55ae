/*
 * Returns the general Welteno rules with one ALLINONE_PACKAGE licence rule, set to true, appended
 * at the end.
 */
namespace WeltenoVendor.RulesProviders
{
	using System.Collections.Generic;
	using System.Threading;
	using TradingPlatform.BusinessLayer.Integration;

	/// <summary>
	/// PriteNixRules.
	/// </summary>
	/// <seealso cref="WeltenoVendor.RulesProviders.GeneralWeltenoRulesProvider" />
	internal class PriteNixRulesProvider : GeneralWeltenoRulesProvider
    {
        /// <summary>
        /// Gets the rules.
        /// </summary>
        /// <param name="token">The token.</param>
        /// <returns>IList&lt;MessageRule&gt;.</returns>
        public override IList<MessageRule> GetRules(CancellationToken token)
        {
            // The base call returns a freshly built list, so adding to it affects only this call's
            // result.
            var result = base.GetRules(token);
            result.Add(new LicenceMessageRule() { Name = "ALLINONE_PACKAGE", Value = true });
            return result;
        }

    }
}
