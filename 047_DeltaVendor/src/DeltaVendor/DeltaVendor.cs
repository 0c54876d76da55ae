/*
 * Connects the trading platform to the Delta exchange through one of two inner vendors, then
 * forwards every platform call to whichever one was built. GetVendorMetaData describes the
 * connection form: a radio that picks the vendor kind, key, secret and environment fields that are
 * enabled only for the second radio option, and two optional address fields. Connect reads those
 * values back and builds the endpoint record, widening it with WithAddresses. It then creates
 * _vendor, relays its messages through PushMessage and lets it do the actual connect. The static
 * constructor checks the assembly holding Core and this assembly before the type is first used.
 */
using System.Collections.Generic;
using System.Net.NetworkInformation;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using LocalizationService = TradingPlatform.BusinessLayer.loc;
using MetaData = TradingPlatform.BusinessLayer.Integration.VendorMetaData;

namespace DeltaVendor
{
    public class DeltaVendor : Vendor
    {
        /// <summary>
        /// The inner vendor that does the real work; null until Connect reaches a known connection
        /// kind, and replaced on each such Connect.
        /// </summary>
        private Vendor _vendor;
        private const string ReferralUrl = "https://india.delta.exchange/?code=REFERRAL_CODE";
        // The exchange's addresses (empty: the chosen environment's own), so a run can point the vendor elsewhere.
        internal const string REST_URL = "REST URL";
        internal const string WS_URL = "WS URL";

        /// <summary>
        /// Runs once, before the first use of the type; each check ends the process through
        /// Environment.Exit rather than throwing, so a failed check leaves no exception for the
        /// platform to show.
        /// </summary>
        static DeltaVendor()
        {
            냶.AssemblyVerifier.Verify(typeof(Core).Assembly.Location);
            냶.AssemblyVerifier.Verify(typeof(DeltaVendor).Assembly.Location);
            // Also requires both assemblies to report the same product and version.
            냶.AssemblyValidator.Validate(typeof(Core).Assembly, typeof(DeltaVendor).Assembly);
        }

        /// <summary>
        /// Called by the platform to learn the vendor's name, its default connection and the
        /// settings it shows; the delegates are static lambdas that build fresh setting objects on
        /// each call.
        /// </summary>
        public static MetaData GetVendorMetaData()
        {
            return new()
            {
                VendorName = a.x.냎(),
                GetDefaultConnections = static () =>
                {
                    return
                    [
                        CreateDefaultConnectionInfo(
                            typeof(DeltaVendor).Assembly,
                            a.x.냎(),
                            a.x.냎(),
                            a.x.낒낿()
                        ),
                    ];
                },
                GetConnectionParameters = static () =>
                {
                    // Each option's text and value come from the same call, so the radio's stored
                    // value equals its label key, and Connect compares against those same calls.
                    SelectItem restOption = new SelectItem(a.x.낷(),
                        a.x.낷());
                    SelectItem wsOption = new SelectItem(a.x.냂(),
                        a.x.냂());
                    SelectItem demo = new SelectItem(
                        a.x.낒낒(),
                        value: CONNECTION_DEMO);
                    SelectItem real = new SelectItem(a.x.낒낭(),
                        value: CONNECTION_REAL);
                    // Enables a setting only while the CONNECTION radio holds wsOption, the option
                    // that Connect turns into a trading vendor needing key and secret.
                    SettingItemRelationEnability
                        checkedRelation = new SettingItemRelationEnability(
                            CONNECTION,
                            new object[] { wsOption });

                    // All items sit in one group; Connect and WithAddresses read them by that
                    // group's name followed by the item's name, so renaming either breaks the
                    // lookups.
                    return new List<SettingItem>()
                    {
                        new SettingItemGroup(
                            a.x.냬(),
                            new List<SettingItem>
                            {
                                new SettingItemRadioLocalized(
                                    CONNECTION,
                                    restOption,
                                    new List<SelectItem>
                                    {
                                        restOption,
                                        wsOption
                                    },
                                    0),

                                new SettingItemString(
                                    a.x.낤(),
                                    string.Empty,
                                    0)
                                {
                                    Text = LocalizationService.key(
                                        key: a.x.낒넌()),
                                    Relation = checkedRelation,
                                },

                                new SettingItemPassword(
                                    a.x.너(),
                                    new PasswordHolder(
                                        a.x.낦(),
                                        true,
                                        a.x.낦()),
                                    0)
                                {
                                    Text = LocalizationService.key(
                                        key: a.x.낒냶()),
                                    Relation = checkedRelation,
                                },

                                new SettingItemSelectorLocalized(
                                    a.x.냣(),
                                    real,
                                    new List<SelectItem> { demo, real },
                                    0)
                                {
                                    Relation = checkedRelation,
                                },
                                new SettingItemString(REST_URL, string.Empty),
                                new SettingItemString(WS_URL, string.Empty)
                            },
                            0)
                    };
                },
            };
        }

        /// <summary>
        /// Checks prerequisites in order (network, then connection kind, then keys for trading) and
        /// returns a failed result with a localized message at the first one missing; _vendor is
        /// assigned only after every check for the chosen kind passes.
        /// </summary>
        public override ConnectionResult Connect(
            ConnectRequestParameters connectRequestParameters)
        {
            // Checked first so an offline machine fails with its own message instead of a later
            // connection error.
            if (!NetworkInterface.GetIsNetworkAvailable())
            {
                return ConnectionResult.CreateFail(
                    LocalizationService._(a.x.낰(), null, a.x.낣()),
                    null);
            }

            IList<SettingItem> settings = connectRequestParameters
                .ConnectionSettings;
            // The first argument is the fallback value; the rest is the path of names leading to
            // the setting.
            string connectionName = settings
                .GetVisibleValueOrDefault(
                    a.x.냎(),
                    a.x.냯());
            string connection = settings
                .GetVisibleValueOrDefault(
                    string.Empty,
                    a.x.냬(), CONNECTION);

            // Empty when no visible value is found for the radio.
            if (string.IsNullOrEmpty(value: connection))
            {
                return ConnectionResult.CreateFail(
                    LocalizationService._(
                        a.x.납(), null, a.x.낣()), null);
            }

            switch (connection)
            {
                // Case labels must be constants, so the comparison with the option values goes in
                // a when clause.
                case var _ when connection == a.x.낷():
                {
                    // Market data needs no keys: the endpoint record is built from the connection
                    // name alone, then given any address overrides.
                    var connectionInfo = new WebServer.DeltaMarketClient(WithAddresses(냶.냶넏.낿(connectionName), settings));
                    _vendor = new 냶.DeltaMarketDataVendor(connectionInfo);

                    break;
                }

                case var _ when connection == a.x.냂():
                {
                    // Key and secret are each required; a missing one fails with its own message
                    // and leaves _vendor unchanged.
                    string apiKey = settings.GetVisibleValueOrDefault(
                        string.Empty,
                        a.x.냬(), a.x.낤());
                    if (string.IsNullOrEmpty(value: apiKey))
                    {
                        return ConnectionResult.CreateFail(
                            LocalizationService._(
                                a.x.냭(), null, a.x.낣()),
                            null);
                    }

                    string secretKey =
                        settings.GetVisibleValueOrDefault(
                            string.Empty,
                            a.x.냬(), a.x.너());
                    if (string.IsNullOrEmpty(value: secretKey))
                    {
                        return ConnectionResult.CreateFail(
                            LocalizationService._(
                                a.x.난(), null, a.x.낣()),
                            null);
                    }

                    // Only an exact match with CONNECTION_DEMO selects the first factory below;
                    // any other value, empty included, selects the second.
                    bool isTestnet = settings
                            .GetVisibleValueOrDefault(
                                string.Empty,
                                a.x.냬(), a.x.냣()) ==
                        CONNECTION_DEMO;
                    var connectionInfo = new WebServer.DeltaTradingClient(WithAddresses(isTestnet
                        ? 냶.냶넏.낒(apiKey, secretKey, connectionName)
                        : 냶.냶넏.낿(apiKey, secretKey, connectionName), settings));
                    _vendor = new 냶.DeltaTradingVendor(connectionInfo);

                    break;
                }

                // Reached when the radio holds a value that matches neither option.
                default:
                    return ConnectionResult.CreateFail(
                        LocalizationService._(
                            a.x.넎(), null, a.x.낣()),
                        null);
            }

            // Hooked before the inner Connect so that messages it raises while connecting are
            // already relayed; Disconnect removes the handler.
            _vendor.NewMessage += OnVendorNewMessage;
            // The inner vendor receives the same parameters, and its result is returned unchanged.
            return _vendor.Connect(connectRequestParameters);
        }

        /// <summary>The endpoints, with the addresses the connection's settings give (where they give one).</summary>
        private static 냎.VendorConnectionInfo WithAddresses(냎.VendorConnectionInfo info, IList<SettingItem> settings)
        {
            // Both fields live in the same group as the rest of the form; an empty string means
            // the box was left blank or is not visible.
            var restUrl = settings.GetVisibleValueOrDefault(string.Empty, a.x.냬(), REST_URL);
            var wsUrl = settings.GetVisibleValueOrDefault(string.Empty, a.x.냬(), WS_URL);
            // The with expression copies the record and swaps only these two members, so keys,
            // environment flag and name are kept; for example, a blank REST box and a filled WS
            // box give the original Rest with the new Ws.
            return info with
            {
                Rest = string.IsNullOrEmpty(restUrl) ? info.Rest : restUrl,
                Ws = string.IsNullOrEmpty(wsUrl) ? info.Ws : wsUrl
            };
        }

        public override void OnConnected(CancellationToken token)
        {
            // Does nothing if no inner vendor was built.
            _vendor?.OnConnected(token: token);
        }

        public override void Disconnect()
        {
            // The inner vendor disconnects before its handler is removed, so messages raised while
            // disconnecting still reach the platform; base.Disconnect runs whether or not a vendor
            // existed.
            if (_vendor != null)
            {
                _vendor.Disconnect();
                _vendor.NewMessage -= OnVendorNewMessage;
            }

            base.Disconnect();
        }

        /// <summary>
        /// Null before the first successful Connect.
        /// </summary>
        public override PingResult Ping() => _vendor?.Ping();

        private void OnVendorNewMessage(object sender, VendorEventArgs e)
        {
            // Re-raises the inner vendor's messages as this vendor's own, which is how the
            // platform receives them.
            PushMessage(message: e.Message);
        }

        /// <summary>
        /// Each member from here on forwards to _vendor; those using ?. yield null or do nothing
        /// before Connect, while those without it, such as this one, need Connect to have built a
        /// vendor.
        /// </summary>
        public override IList<MessageRule> GetRules(CancellationToken token) =>
            _vendor.GetRules(token: token);

        public override IList<MessageAccount> GetAccounts(
            CancellationToken token) =>
            _vendor.GetAccounts(token: token);

        public override IList<MessageCryptoAssetBalances>
            GetCryptoAssetBalances(
                CancellationToken token) =>
            _vendor.GetCryptoAssetBalances(token: token);

        public override IList<MessageSymbol> GetSymbols(
                CancellationToken token) =>
            _vendor?.GetSymbols(token: token);

        public override MessageSymbolTypes GetSymbolTypes(
                CancellationToken token) =>
            _vendor?.GetSymbolTypes(token: token);

        public override IList<MessageAsset> GetAssets(
            CancellationToken token) => _vendor?.GetAssets(token: token);

        public override IList<MessageExchange> GetExchanges(
                CancellationToken token) =>
            _vendor?.GetExchanges(token: token);

        /// <summary>
        /// Option series, futures, strikes, non-fixed symbols and symbol search all take that
        /// unchecked path, as does AllowNonFixedList.
        /// </summary>
        public override IList<MessageOptionSerie> GetOptionSeries(
                GetOptionSeriesRequestParameters requestParameters) =>
            _vendor.GetOptionSeries(requestParameters: requestParameters);

        public override IList<MessageSymbolInfo> GetFutureContracts(
                GetFutureContractsRequestParameters requestParameters) =>
            _vendor.GetFutureContracts(requestParameters: requestParameters);

        public override IList<MessageSymbolInfo> GetStrikes(
                GetStrikesRequestParameters requestParameters) =>
            _vendor.GetStrikes(requestParameters: requestParameters);

        public override MessageSymbol GetNonFixedSymbol(
                GetSymbolRequestParameters requestParameters) =>
            _vendor.GetNonFixedSymbol(requestParameters: requestParameters);

        public override IList<MessageSymbolInfo> SearchSymbols(
                SearchSymbolsRequestParameters requestParameters) =>
            _vendor.SearchSymbols(requestParameters: requestParameters);

        public override bool AllowNonFixedList => _vendor.AllowNonFixedList;

        public override IList<OrderType> GetAllowedOrderTypes(
            CancellationToken token) =>
            _vendor?.GetAllowedOrderTypes(token: token);

        public override IList<MessageOpenOrder> GetPendingOrders(
            CancellationToken token) =>
            _vendor?.GetPendingOrders(token: token);

        public override IList<MessageOpenPosition> GetPositions(
            CancellationToken token) =>
            _vendor?.GetPositions(token: token);

        public override PnL CalculatePnL(PnLRequestParameters parameters) =>
            _vendor?.CalculatePnL(parameters: parameters);

        /// <summary>
        /// Trading operations return null rather than a failed result while no inner vendor exists.
        /// </summary>
        public override TradingOperationResult PlaceOrder(
                PlaceOrderRequestParameters parameters) =>
            _vendor?.PlaceOrder(parameters: parameters);

        public override TradingOperationResult PlaceMultiOrder(
                PlaceMultiOrderOrderRequestParameters parameters) =>
            _vendor?.PlaceMultiOrder(parameters: parameters);

        public override TradingOperationResult ModifyOrder(
                ModifyOrderRequestParameters parameters) =>
            _vendor?.ModifyOrder(parameters: parameters);

        public override TradingOperationResult CancelOrder(
                CancelOrderRequestParameters parameters) =>
            _vendor?.CancelOrder(parameters: parameters);

        public override TradingOperationResult ClosePosition(
                ClosePositionRequestParameters parameters) =>
            _vendor?.ClosePosition(parameters: parameters);

        /// <summary>
        /// Subscribing before Connect is silently skipped.
        /// </summary>
        public override void SubscribeSymbol(
                SubscribeQuotesParameters parameters) =>
            _vendor?.SubscribeSymbol(parameters: parameters);

        public override void UnSubscribeSymbol(
                SubscribeQuotesParameters parameters) =>
            _vendor?.UnSubscribeSymbol(parameters: parameters);

        /// <summary>
        /// History, reports, custom requests, trades and order history follow the same
        /// null-conditional forwarding.
        /// </summary>
        public override HistoryMetadata GetHistoryMetadata(
                CancellationToken cancelationToken) =>
            _vendor?.GetHistoryMetadata(cancelationToken: cancelationToken);

        public override IList<IHistoryItem> LoadHistory(
                HistoryRequestParameters requestParameters) =>
            _vendor?.LoadHistory(requestParameters: requestParameters);

        public override IList<MessageReportType> GetReportsMetaData(
                CancellationToken token) =>
            _vendor?.GetReportsMetaData(token: token);

        public override Report GenerateReport(
                ReportRequestParameters reportRequestParameters) =>
            _vendor?.GenerateReport(reportRequestParameters: reportRequestParameters);

        public override void SendCustomRequest(
                RequestParameters parameters) =>
            _vendor?.SendCustomRequest(parameters: parameters);

        public override TradesHistoryMetadata GetTradesMetadata() =>
            _vendor?.GetTradesMetadata();

        public override IList<MessageTrade> GetTrades(
                TradesHistoryRequestParameters parameters) =>
            _vendor?.GetTrades(parameters: parameters);

        public override IList<MessageOrderHistory> GetOrdersHistory(
                OrdersHistoryRequestParameters parameters) =>
            _vendor?.GetOrdersHistory(parameters: parameters);
    }
}
