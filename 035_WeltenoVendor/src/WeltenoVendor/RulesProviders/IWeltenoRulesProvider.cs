using System.Collections.Generic;
using System.Threading;
using TradingPlatform.BusinessLayer.Integration;

namespace WeltenoVendor.RulesProviders;

/// <summary>
/// Allows to return a list of message filtering rules.
/// </summary>
internal interface IWeltenoRulesProvider
{
	/// <summary>
	/// Aggregate Level 2 indicator.
	/// </summary>
	bool AggregatedLevel2 { get; set; }

	/// <summary>
	/// Indicates that an all-in-one rule should be retrieved.
	/// </summary>
	bool AddAllInOneRule { get; set; }

	/// <summary>
	/// Returns a list of message filtering rules.
	/// </summary>
	/// <param name="token">Cancellation token.</param>
	/// <returns>The list of message filtering rules.</returns>
	IList<MessageRule> GetRules(CancellationToken token);
}
