#pragma warning disable CA1715

namespace ProjectXVendor.API.RTD.Models;

/// <summary>
/// Describes the direction of a trade (<see href="https://gateway.docs.projectx.com/docs/constants/#trade-side">Product documentation</see>).
/// </summary>
[System.Reflection.Obfuscation(Exclude = true)]
internal enum ProjectXGatewayTradeType
{
	/// <summary>
	/// Buy.
	/// </summary>
	Buy = 0,

	/// <summary>
	/// Sell.
	/// </summary>
	Sell = 1,
}
