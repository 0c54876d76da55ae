/*
 * Creates the Binance vendor services by running each builder initialization step in one fixed
 * chain, from connection info and settings through the API clients to the trading vendor, then
 * calling Build.
 */
namespace 낙;

internal static class OrderTypeBuilderExtensions
{
	public static BinanceVendorServices BuildAll(this VendorBuilder builder)
	{
		return builder.InitConnectionInfo().InitVendorSettings().InitDebugLogger().InitStreamLimits()
			.InitStreamAdapterFactories()
			.InitStreamConnectionManagerConfigs()
			.InitApiLimiters()
			.InitMarketDataApiClient()
			.InitTradingApiClient()
			.InitContext()
			.InitFactory()
			.InitAccountStreamProcessor()
			.InitExternalVendor()
			.InitSymbolVendor()
			.InitTradingVendor()
			.Build();
	}
}
