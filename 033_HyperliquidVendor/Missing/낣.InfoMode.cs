using HyperliquidVendor;
using HyperliquidVendor.API;

namespace 낣
{
	/// <summary>
	/// The connection settings under the name the vendor uses: the REST and WebSocket endpoints, the Mainnet switch and,
	/// in Trading mode, the wallet (user) and its secret key.
	/// </summary>
	internal class 낣냓 : HyperliquidConnectionSettings
	{
		public bool IsMainnet { get; }

		public 낣냓(string rest, string ws, bool isMainnet) : base(rest, ws, false)
		{
			IsMainnet = isMainnet;
		}

		public 낣냓(string user, string secret, string rest, string ws, bool isMainnet) : base(user, secret, rest, ws, false)
		{
			IsMainnet = isMainnet;
		}
	}

	/// <summary>
	/// Info-mode client: the adapter over the info endpoint and the public stream.
	/// </summary>
	internal class 낣낹 : HyperliquidAdapter
	{
		public 낣낹(낣냓 settings) : base(settings)
		{
		}
	}

	/// <summary>
	/// Info-mode vendor: the internal market-data vendor over the info-mode client.
	/// </summary>
	internal class 낣내 : HyperliquidInternalVendor
	{
		public 낣내(낣낹 adapter) : base(adapter)
		{
		}
	}

	/// <summary>
	/// Number parsing under the name the account models use.
	/// </summary>
	internal static class 낣넋
	{
		internal static double 낿(string text, double fallback) => NumberParser.ParseOrDefault(text, fallback);
	}

	/// <summary>
	/// An order status update (order, status, statusTimestamp) under the name the open-order model reads.
	/// </summary>
	internal class 낣냢 : HyperliquidVendor.Models.HyperliquidOrderUpdate
	{
	}

	/// <summary>
	/// The open-orders reply under the name the open-order model reads: the part's HyperliquidOpenOrders, its order
	/// (order type, time in force, trigger price and the rest) as 낿.
	/// </summary>
	internal class 낣넂 : HyperliquidVendor.Models.HyperliquidOpenOrders
	{
		internal class 낿 : Order
		{
		}
	}
}
