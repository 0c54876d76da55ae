using HyperliquidVendor;
using HyperliquidVendor.API;

namespace 낣
{
	/// <summary>
	/// The connection settings the vendor builds (HyperliquidConverter.CreateSettings): the REST and WebSocket endpoints, the Mainnet switch and,
	/// in Trading mode, the wallet (user) and its secret key.
	/// </summary>
	internal class HyperliquidVendorSettings : HyperliquidConnectionSettings
	{
		public bool IsMainnet { get; }

		public HyperliquidVendorSettings(string rest, string ws, bool isMainnet) : base(rest, ws, false)
		{
			IsMainnet = isMainnet;
		}

		public HyperliquidVendorSettings(string user, string secret, string rest, string ws, bool isMainnet) : base(user, secret, rest, ws, false)
		{
			IsMainnet = isMainnet;
		}
	}

	/// <summary>
	/// Info-mode client: the adapter over the info endpoint and the public stream.
	/// </summary>
	internal class HyperliquidInfoClient : HyperliquidAdapter
	{
		public HyperliquidInfoClient(HyperliquidVendorSettings settings) : base(settings)
		{
		}
	}

	/// <summary>
	/// Info-mode vendor: the internal market-data vendor over the info-mode client.
	/// </summary>
	internal class HyperliquidInfoVendor : HyperliquidInternalVendor
	{
		public HyperliquidInfoVendor(HyperliquidInfoClient adapter) : base(adapter)
		{
		}
	}
}
