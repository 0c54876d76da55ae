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
	}
}
