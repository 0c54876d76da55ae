/*
 * Groups fixed string names for the exchange, the info and trading groups, credential and order
 * book setting keys, a default id and the USDC quote asset.
 */
namespace 낣
{
	internal class HyperliquidConstants
	{
		public const string ExchangeName = "Hyperliquid";

		public const string InfoGroup = "Info";

		public const string TradingGroup = "Trading";

		public const string UserKey = "User";

		public const string SecretKey = "SecretKey";

		public const string FastOrderBook = "FastOrderBook";

		public const string TradingInfoGroup = "#20.Trading info";

		public const string DefaultId = "1";

		public const string QuoteAsset = "USDC";
	}
}
