namespace WeltenoVendor.RulesProviders
{
	using System.Collections.Generic;
	using System.Threading;
	using TradingPlatform.BusinessLayer.Integration;

	/// <summary>
	/// RenriRoRulesProvider.
	/// </summary>
	/// <seealso cref="WeltenoVendor.RulesProviders.GeneralWeltenoRulesProvider" />
	internal class RenriRoRulesProvider : GeneralWeltenoRulesProvider
    {
        /// <summary>
        /// Gets the rules.
        /// </summary>
        /// <param name="token">The token.</param>
        /// <returns>IList&lt;MessageRule&gt;.</returns>
        public override IList<MessageRule> GetRules(CancellationToken token)
        {
            // Uses the general rules unchanged, so no licence package is added.
            return base.GetRules(token);
        }
    }
}
