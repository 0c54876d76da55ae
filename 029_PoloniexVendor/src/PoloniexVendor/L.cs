/*
 * Holds the vendor's shared strings in one static class: the logo file and ping host, setting
 * names, error and report texts, rule names, order type ids and number formats. PoloniexVendor
 * imports it with a using static directive, so every field is read there by its bare name. Several
 * setting names are used twice, once to declare a setting and once as the path Connect reads its
 * saved value back by.
 */
using TradingPlatform.BusinessLayer;

namespace PoloniexVendor
{
    /// <summary>
    /// Utility class with translations
    /// </summary>
    internal static class L
    {
        public static string LogoName = "logo.svg";
        public static string PingHost = "api.poloniex.com";

        /// <summary>
        /// API_keys, PublicKey, PrivateKey, Orders_management, Advanced_orders_management and
        /// Spread_percent both name the settings built in GetVendorMetaData and form the paths
        /// Connect passes to GetItemByPath, so changing one of these strings changes both at once.
        /// </summary>
        public static string API_keys = "API keys";
        public static string PublicKey = "PublicKey";
        public static string PrivateKey = "SecretKey";
        public static string Unspecified = "Unspecified";
        public static string Orders_management = "Orders management";
        public static string Advanced_orders_management = "Advanced orders management";
        public static string Adds_ability_to_use_various_order_types_and_to_modify_placed_orders = "Adds ability to use various order types and to modify placed orders";
        public static string Spread_percent = "Spread, %";
        public static string Sets_spread_on_placing_aggressive_orders = "(Poloniex) Sets spread in percent for aggressive orders (Market orders) on Poloniex when Advanced Order Management option enabled";
        public static string Orders_management_customization = "Orders management customization";

        public static string NoInternetError = "No Internet conection";
        public static string EmptyPublicKeyError = "Public key is empty";
        public static string PrivateKeyIsNullError = "Secret key is empty";

        /// <summary>
        /// TimeDifference is the category of the info ticket OnConnected raises; the message joins
        /// TooBigTimeDifferenceText, the absolute offset, Faster or Slower by its sign, and
        /// TimeSyncingText.
        /// </summary>
        public static string TimeDifference = "Time difference";
        public static string TooBigTimeDifferenceText = "Time difference is too big! Orders may be rejected";
        public static string Faster = "faster";
        public static string Slower = "slower";
        public static string TimeSyncingText = "ajust may improve your experience.";

        /// <summary>
        /// Rule names reported by GetRules, each paired with a fixed true or false value there.
        /// </summary>
        public static string LIMIT_BUY = "LIMIT_BUY";
        public static string MARKET_BUY = "MARKET_BUY";
        public static string LIMIT_SELL = "LIMIT_SELL";
        public static string ORDERS_AMEND = "ORDERS_AMEND";

        /// <summary>
        /// LIMIT and MARKET take the platform's own order type ids, so PlaceOrder can match a
        /// request against MARKET and rewrite it as LIMIT, and OnOrderClose can set MARKET back on
        /// the history entry.
        /// </summary>
        public static string LIMIT = OrderType.Limit;
        public static string MARKET = OrderType.Market;

        /// <summary>
        /// Used as the id of the single exchange returned by GetExchanges.
        /// </summary>
        public static string UserId = "1";

        public static string CurrentQuoteIsAbsentError = "Current quote is absent";
        public static string SymbolDoesNotExistError = "Symbol does not exist";
        public static string FOKIOCIncorrectType = "You can NOT place Margin order with types different from GTC";
        public static string IOCProcessingErrorText = "Order Canceled by Poloniex (IOC Processing ERROR)";
        public static string OrderIdIsInvalid = "OrderId is invalid";
        public static string PositionIsAbsentError = "Position is absent on poloniex";

        public static string DepositReportText = "deposits report";
        public static string TradesReportText = "trades report";
        public static string From = "From";
        public static string To = "To";

        public static string DateColumn = "Date";
        public static string TypeColumn = "Type";
        public static string CurrencyColumn = "Currency";
        public static string AmountColumn = "Amount";
        public static string StatusColumn = "Status";
        public static string AddressColumn = "Address";
        public static string IPAddressColumn = "IPAddress";
        public static string ConfirmationsColumn = "Confirmations";
        public static string TxIDColumn = "TxID";
        public static string WithdrawalNumberColumn = "Withdrawal number";
        public static string SymbolColumn = "Symbol";
        public static string SideColumn = "Side";
        public static string CategoryColumn = "Category";
        public static string PriceColumn = "Price";
        public static string FeeColumn = "Fee";
        public static string TotalColumn = "Total";

        /// <summary>
        /// FeeFormat always shows at least two decimals and more only as the value needs them: 0.5
        /// prints 0.50 and 0.000123 prints 0.000123. FeeValueFormat works the same way but stops at
        /// four decimals.
        /// </summary>
        public static string FeeFormat = "0.00############";
        public static string FeeText = "; Fee: ";
        public static string FeeValueFormat = "0.00##";
        public static string UnitX = "x";
        public static string BuySide = "Buy";
        public static string SellSide = "Sell";

        /// <summary>
        /// BtcUsdtPair is the ticker whose last price turns BTC values into USD in
        /// UpdatedCryptoBalances; UsdtName marks the one asset whose total is already taken as its
        /// USD value.
        /// </summary>
        public static string BtcUsdtPair = "BTC_USDT";
        public static string UsdtName = "USDT";
        /// <summary>
        /// Account id given to every crypto balance message: the one crypto account's, the exchange (spot) account
        /// (PoloniexConstants.GetAccount), whose id is its name, as the order and trade messages name it.
        /// </summary>
        public static string MarginAccount = Resources.PoloniexResources.Exchange;

        /// <summary>
        /// Logged together with the vendor name and the current UTC time whenever the client
        /// reports that its sockets disconnected.
        /// </summary>
        public static string DisconnectedAt = "Disconnected At";
    }
}
