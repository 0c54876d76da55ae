using System.Collections.Generic;
using System.Threading;

namespace ProjectXVendor.Rules;

/// <summary>
/// Allows to return a list of message filtering rules.
/// </summary>
internal interface IProjectXRulesProvider
{
	/// <summary>
	/// Returns a list of message filtering rules.
	/// </summary>
	/// <param name="token">Cancellation token.</param>
	/// <returns>A list of message filtering rules.</returns>
	IList<TradingPlatform.BusinessLayer.Integration.MessageRule> GetRules(CancellationToken token);
}
