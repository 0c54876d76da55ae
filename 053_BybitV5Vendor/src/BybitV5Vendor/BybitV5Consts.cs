/*
 * String constants shared across the vendor: captions for settings and setting groups, identifiers
 * for credential and loading options, REST and WebSocket host names for the main, testnet, demo
 * and regional environments, site IDs and two coin codes. Nothing here is computed, so each value
 * is fixed when the code compiles.
 */
namespace BybitV5Vendor;

class BybitV5Consts
{
    public const string VendorName = "Bybit V5";

    public const string ExchangeName = "Bybit";

    public const string InfoGroup = "Info";

    public const string TradingGroup = "Trading";

    public const string ConnectionType = "Connection type";

    public const string Testnet = "Testnet";

    /// <summary>
    /// apiKey, secretKey and restUrl are camelCase identifiers rather than readable captions like
    /// the names around them, so editing them changes the identifier itself, not just the text a
    /// user sees.
    /// </summary>
    public const string ApiKey = "apiKey";

    public const string SecretKey = "secretKey";

    public const string RestUrl = "restUrl";

    public const string Exchange = "Exchange";

    public const string AccountType = "Account type";

    /// <summary>
    /// The "#NN." prefix is part of the caption text itself; TradingInfoGroup and MarginGroup both
    /// use "#20.", and the cross and isolated leverage groups both use "#30.".
    /// </summary>
    public const string GeneralGroup = "#10.General";

    public const string TradingInfoGroup = "#20.Trading info";

    public const string CrossLeverageGroup = "#30.Cross leverage";

    public const string IsolatedLeverageGroup = "#30.Isolated leverage";

    public const string MarginGroup = "#20.Margin";

    public const string AccountActivityGroup = "#40.Account activity";

    public const string InfoSortedGroup = "#80.Info";

    public const string ReferralUrl = "https://www.bybit.com/en-US/invite?ref=REFERRAL_CODE";

    public const string SpotExchange = "Spot exchange";

    public const string InverseFuturesExchange = "Inverse futures exchange";

    public const string PerpetualFuturesExchange = "Perpetual futures exchange";

    public const string OptionsExchange = "Options exchange";

    /// <summary>
    /// These two load options are internal camelCase identifiers, while LoadOpenInterest next to
    /// them is a readable caption.
    /// </summary>
    internal const string LoadUserTrades = "loadUserTrades";

    internal const string LoadUserOrders = "loadUserOrders";

    internal const string LoadOpenInterest = "Load open interest";

    public const string RestUrlName = "REST URL";

    public const string RestSiteIdName = "REST Site ID";

    public const string WsUrlName = "WS URL";

    // Endpoints
    public const string RestHostMain = "api.bybit.com";

    /// <summary>
    /// Besides the main host, the REST list has a global demo host and regional hosts; only some of
    /// the regional families also have a testnet host.
    /// </summary>
    public const string RestHostTestnet = "api-testnet.bybit.com";

    public const string RestHostTestnetJapan = "api-testnet.manepa.jp";

    public const string RestHostTestnetSparkFintech = "api-testnet.spark-fintech.com";

    public const string RestHostDemo = "api-demo.bybit.com";

    public const string RestHostNetherlands = "api.bybit.nl";

    public const string RestHostTurkey = "api.bybit.tr";

    public const string RestHostKazakhstan = "api.bybit.kz";

    public const string RestHostGeorgia = "api.bybitgeorgia.ge";

    public const string RestHostUae = "api.bybit.ae";

    public const string RestHostEurope = "api.bybit.eu";

    public const string RestHostIndonesia = "api.bybit.id";

    public const string RestHostJapan = "api.manepa.jp";

    public const string RestHostSparkFintech = "api.spark-fintech.com";

    public const string RestHostBytick = "api.bytick.com";

    public const string RestHostBytickTestnet = "api-testnet.bytick.com";

    public const string RestHostBytickDemo = "api-demo.bytick.com";

    /// <summary>
    /// WebSocket hosts are defined only for the two global domain families, each in main, testnet
    /// and demo form; no regional WebSocket host is listed.
    /// </summary>
    public const string WsHostMain = "stream.bybit.com";

    public const string WsHostTestnet = "stream-testnet.bybit.com";

    public const string WsHostDemo = "stream-demo.bybit.com";

    public const string WsHostBytick = "stream.bytick.com";

    public const string WsHostBytickTestnet = "stream-testnet.bytick.com";

    public const string WsHostBytickDemo = "stream-demo.bytick.com";

    /// <summary>
    /// Site IDs are upper-case codes kept apart from the host names, to go with the "REST Site ID"
    /// caption above.
    /// </summary>
    public const string SiteIdGeneral = "GENERAL";

    public const string SiteIdBrazil = "BRA_BTL";

    public const string SiteIdArgentina = "ARG_BTL";

    /// <summary>
    /// Coin codes are exact upper-case tickers, so string comparisons against them are
    /// case-sensitive.
    /// </summary>
    public const string Usdt = "USDT";

    public const string Usdc = "USDC";
}
