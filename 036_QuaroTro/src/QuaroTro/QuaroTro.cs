using System.Collections.Generic;
using System.Net.NetworkInformation;
using System.Threading;
using QuaroTro.Shared;
using QuaroTro.VendorScaffolding.Credentials;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace QuaroTro
{
    public partial class QuaroTro : Vendor
    {
        /// <summary>
        /// Runs once, before any member of this type is used. The process is closed unless both the
        /// host and this assembly are signed and report the same product and version.
        /// </summary>
        static QuaroTro() {
            FileSignatureCheck.EnsureSigned(typeof(Core).Assembly.Location);
            FileSignatureCheck.EnsureSigned(typeof(QuaroTro).Assembly.Location);
            // Signatures are checked before names and versions, so an unsigned file ends the
            // process before its attributes are read.
            AssemblyNameCheck.Verify(typeof(Core).Assembly, typeof(QuaroTro).Assembly);
        }

        /// <summary>
        /// Represents meta data information about vendor's capabilities
        /// </summary>
        public static VendorMetaData GetVendorMetaData() {
            // Builds the connection dialog. Every credential item sits in the "Connection type"
            // group, which is why Connect reads each value with that group key first.
            var vendorMetaData = new VendorMetaData
            {
                VendorName = Constants.VendorName,
                GetDefaultConnections = () => new List<ConnectionInfo>
                {
                    CreateDefaultConnectionInfo(typeof(QuaroTro).Assembly, Constants.VendorName,Constants.VendorName, Constants.InfoSettingKey)
                },
                GetConnectionParameters = () => new List<SettingItem>
                {
                    new SettingItemGroup(Constants.ConnectionTypeSettingKey, new List<SettingItem>()
                    {
                        new SettingItemRadioLocalized(Vendor.CONNECTION,
                            new SelectItem(Vendor.CONNECTION_DEMO,Vendor.CONNECTION_DEMO),
                            new List<SelectItem>()
                            {
                                new(Vendor.CONNECTION_DEMO, Vendor.CONNECTION_DEMO),
                                new(Vendor.CONNECTION_REAL, Vendor.CONNECTION_REAL),
                            },
                            0),
                        new SettingItemString(Constants.ApiKeySettingKey,string.Empty,0)
                        {
                            Text = loc.key(VendorTexts.ApiKeyLabel)
                        },
                        new SettingItemPassword(Constants.SecretSettingKey,new PasswordHolder(VendorTexts.DefaultPassword,true,VendorTexts.DefaultPassword),0)
                        {
                            Text = loc.key(VendorTexts.SecretLabel)
                        },

                        new SettingItemPassword(Constants.PublicJwtSettingKey,new PasswordHolder(VendorTexts.DefaultPassword,true,VendorTexts.DefaultPassword),0)
                        {
                            Text = loc.key(VendorTexts.PublicJwtLabel)
                        },
                        
                        new SettingItemPassword(Constants.PrivateJwtSettingKey,new PasswordHolder(VendorTexts.DefaultPassword,true,VendorTexts.DefaultPassword),0)
                        {
                            Text = loc.key(VendorTexts.PrivateJwtLabel)
                        },
                    })
                },
            };

            return vendorMetaData;
        }

        /// <summary>
        /// Set only by Connect. Until then, members using "?." return null or do nothing, while
        /// members without it dereference this field directly.
        /// </summary>
        private Vendor internalVendor;
        /// <summary>
        /// Handles building connection to server
        /// </summary>
        public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters) {
            // Fails fast without creating a client when no network interface is up.
            if (!NetworkInterface.GetIsNetworkAvailable()) {
                return ConnectionResult.CreateFail(loc._(VendorTexts.NetworkUnavailable, null, VendorTexts.LocalizationContext), null);
            }

            var settings = connectRequestParameters.ConnectionSettings;

            // Falls back to the vendor name when no account name is set.
            var accountName = settings.GetVisibleValueOrDefault<string>(Constants.VendorName, VendorTexts.AccountNameKey);

            // The API key, secret, private token and public token are each required. The first
            // empty one stops the connection, and its own message is shown.
            var apiKey = settings.GetVisibleValueOrDefault<string>(string.Empty, Constants.ConnectionTypeSettingKey, Constants.ApiKeySettingKey);
            if (string.IsNullOrEmpty(apiKey)) {
                return ConnectionResult.CreateFail(loc._(VendorTexts.ApiKeyRequired, null, VendorTexts.LocalizationContext), null);
            }

            var secretKey = settings.GetVisibleValueOrDefault<string>(string.Empty, Constants.ConnectionTypeSettingKey, Constants.SecretSettingKey);
            if (string.IsNullOrEmpty(secretKey)) {
                return ConnectionResult.CreateFail(loc._(VendorTexts.SecretRequired, null, VendorTexts.LocalizationContext), null);
            }

            var privateJWT = settings.GetVisibleValueOrDefault<string>(string.Empty, Constants.ConnectionTypeSettingKey, Constants.PrivateJwtSettingKey);
            if (string.IsNullOrEmpty(privateJWT)) {
                return ConnectionResult.CreateFail(loc._(VendorTexts.PrivateJwtRequired, null, VendorTexts.LocalizationContext), null);
            }

            var publicJWT = settings.GetVisibleValueOrDefault<string>(string.Empty, Constants.ConnectionTypeSettingKey, Constants.PublicJwtSettingKey);
            if (string.IsNullOrEmpty(publicJWT)) {
                return ConnectionResult.CreateFail(loc._(VendorTexts.PublicJwtRequired, null, VendorTexts.LocalizationContext), null);
            }

            // The demo endpoints are used only when the selection equals the demo value. A missing
            // or different value selects the real endpoints.
            var credentials = new Credentials(
                settings.GetVisibleValueOrDefault<string>(string.Empty, Constants.ConnectionTypeSettingKey, Vendor.CONNECTION) ==
                Vendor.CONNECTION_DEMO
                    ? VendorCredentialsProvider.CreateTestnet(apiKey, secretKey, accountName, publicJWT, privateJWT)
                    : VendorCredentialsProvider.CreateMainnet(apiKey, secretKey, accountName, publicJWT, privateJWT));

            // A new client is created on each Connect, replacing any earlier one without
            // disconnecting it here.
            internalVendor = new QuaroTroInternal(credentials);
            // Messages from the client are forwarded to the platform. The handler is removed again
            // in Disconnect.
            internalVendor.NewMessage += InternalVendor_NewMessage;
            return internalVendor?.Connect(connectRequestParameters);
        }

        /// <summary>
        /// Will be called after very connection. Subscribe to account/trade update requests can be placed here 
        /// </summary>
        public override void OnConnected(CancellationToken token) {
            internalVendor?.OnConnected(token);
        }

        /// <summary>
        /// Handles disconnecting from server
        /// </summary>
        public override void Disconnect() {
            // The handler is detached after the client disconnects, so messages raised while
            // disconnecting still reach the platform.
            if (internalVendor != null) {
                internalVendor.Disconnect();
                internalVendor.NewMessage -= InternalVendor_NewMessage;
            }
            // The base disconnect runs even when Connect never created a client.
            base.Disconnect();
        }

        /// <summary>
        /// Periodically reports current state of the connection
        /// </summary>
        public override PingResult Ping() {
            // Returns null when no client exists.
            return internalVendor?.Ping();
        }

        private void InternalVendor_NewMessage(object sender, VendorEventArgs args) {
            // Forwards each client message unchanged to the platform.
            base.PushMessage(args.Message);
        }

        /// <summary>
        /// Allows to download account's order/position rules 
        /// </summary>
        public override IList<MessageRule> GetRules(CancellationToken token) {
            // Uses the field directly, so it requires a successful Connect first.
            return internalVendor.GetRules(token);
        }

        /// <summary>
        /// Allows to download accounts list 
        /// </summary>
        public override IList<MessageAccount> GetAccounts(CancellationToken token) {
            // Uses the field directly, so it requires a successful Connect first.
            return internalVendor.GetAccounts(token);
        }

        /// <summary>
        /// Allows to download crypto asset balances 
        /// </summary>
        public override IList<MessageCryptoAssetBalances> GetCryptoAssetBalances(CancellationToken token) {
            // Uses the field directly, so it requires a successful Connect first.
            return internalVendor.GetCryptoAssetBalances(token);
        }

        /// <summary>
        /// Allows to download tradable symbols 
        /// </summary>
        public override IList<MessageSymbol> GetSymbols(CancellationToken token) {
            return internalVendor?.GetSymbols(token);
        }

        /// <summary>
        /// Allows to download supported by the server symbol types 
        /// </summary>
        public override MessageSymbolTypes GetSymbolTypes(CancellationToken token) {
            return internalVendor?.GetSymbolTypes(token);
        }

        /// <summary>
        /// Allows to download assets 
        /// </summary>
        public override IList<MessageAsset> GetAssets(CancellationToken token) {
            return internalVendor?.GetAssets(token);
        }

        /// <summary>
        /// Allows to download supported by the server exchanges 
        /// </summary>
        public override IList<MessageExchange> GetExchanges(CancellationToken token) {
            return internalVendor?.GetExchanges(token);
        }

        /// <summary>
        /// Allows to download supported by the server order types 
        /// </summary>
        public override IList<OrderType> GetAllowedOrderTypes(CancellationToken token) {
            return internalVendor?.GetAllowedOrderTypes(token);
        }

        /// <summary>
        /// Allows to download pending orders
        /// </summary>
        public override IList<MessageOpenOrder> GetPendingOrders(CancellationToken token) {
            return internalVendor?.GetPendingOrders(token);
        }

        /// <summary>
        /// Allows to download positions
        /// </summary>
        public override IList<MessageOpenPosition> GetPositions(CancellationToken token) {
            return internalVendor?.GetPositions(token);
        }

        /// <summary>
        /// Allows to calculate PnL
        /// </summary>
        public override PnL CalculatePnL(PnLRequestParameters parameters) {
            return internalVendor?.CalculatePnL(parameters);
        }

        /// <summary>
        /// Allows to place an order
        /// </summary>
        public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters) {
            return internalVendor?.PlaceOrder(parameters);
        }

        /// <summary>
        /// Allows to place multiple orders
        /// </summary>
        public override TradingOperationResult PlaceMultiOrder(PlaceMultiOrderOrderRequestParameters parameters) {
            return internalVendor?.PlaceMultiOrder(parameters);
        }

        /// <summary>
        /// Allows to modify an order
        /// </summary>
        public override TradingOperationResult ModifyOrder(ModifyOrderRequestParameters parameters) {
            return internalVendor?.ModifyOrder(parameters);
        }

        /// <summary>
        /// Allows to cancel an order
        /// </summary>
        public override TradingOperationResult CancelOrder(CancelOrderRequestParameters parameters) {
            return internalVendor?.CancelOrder(parameters);
        }

        /// <summary>
        /// Allows to close a position
        /// </summary>
        public override TradingOperationResult ClosePosition(ClosePositionRequestParameters parameters) {
            return internalVendor?.ClosePosition(parameters);
        }

        /// <summary>
        /// Allows to subscribe to symbol ticks
        /// </summary>
        public override void SubscribeSymbol(SubscribeQuotesParameters parameters) {
            internalVendor?.SubscribeSymbol(parameters);
        }

        /// <summary>
        /// Allows to unsubscribe from symbol ticks
        /// </summary>
        public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters) {
            internalVendor?.UnSubscribeSymbol(parameters);
        }

        /// <summary>
        /// Allows to download details about available history
        /// </summary>
        public override HistoryMetadata GetHistoryMetadata(CancellationToken cancelationToken) {
            return internalVendor?.GetHistoryMetadata(cancelationToken);
        }

        /// <summary>
        /// Allows to download history
        /// </summary>
        public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters) {
            return internalVendor?.LoadHistory(requestParameters);
        }

        /// <summary>
        /// Allows to get types of available vendor reports
        /// </summary>
        public override IList<MessageReportType> GetReportsMetaData(CancellationToken token) {
            return internalVendor?.GetReportsMetaData(token);
        }

        /// <summary>
        /// Allows to download vendor report
        /// </summary>
        public override Report GenerateReport(ReportRequestParameters reportRequestParameters) {
            return internalVendor?.GenerateReport(reportRequestParameters);
        }

        /// <summary>
        /// Allows to send account related custom requests
        /// </summary>
        public override void SendCustomRequest(RequestParameters parameters) {
            internalVendor?.SendCustomRequest(parameters);
        }

        /// <summary>
        /// Allows to download trades history metadata (range of allowed trades requests e.g earliest history date)
        /// </summary>
        public override TradesHistoryMetadata GetTradesMetadata() {
            return internalVendor?.GetTradesMetadata();
        }

        /// <summary>
        /// Allows to download trades history
        /// </summary>
        public override IList<MessageTrade> GetTrades(TradesHistoryRequestParameters parameters) {
            return internalVendor?.GetTrades(parameters);
        }

        /// <summary>
        /// Allows to download orders history
        /// </summary>
        public override IList<MessageOrderHistory> GetOrdersHistory(OrdersHistoryRequestParameters parameters) {
            return internalVendor?.GetOrdersHistory(parameters);
        }

        /// <summary>
        /// Allows to create the order types' balance calculators
        /// </summary>
        protected override IBalanceCalculator CreateBalanceCalculator(Symbol symbol, Account account) {
            return (internalVendor as IBalanceCalculatorFactory)?.CreateBalanceCalculator(symbol, account);
        }
    }
}
