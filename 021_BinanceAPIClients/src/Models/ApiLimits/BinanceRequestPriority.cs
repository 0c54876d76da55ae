using System.Collections.Concurrent;
using Newtonsoft.Json;

namespace BinanceAPI.Clients.Models.ApiLimits
{
	/// <summary>
	/// Ordering weight for requests competing for limited request capacity.
	/// </summary>
	public enum BinanceRequestPriority
	{
		Low,
		Medium,
		High,

		// Names the vendor (022) gives its calls; each stands for one of the three levels above, so
		// the limiter treats it as that level.
		Repeater = Low,
		UaC = Low,
		UaM = Low,
		None = Medium,
		Default = Medium,
		Normal = Medium,
		MarketDepth = Medium,
		Level1 = High,
		RealTimeOrder = High,
	}
}
