/*
 * Adapts a Gate.io connection to the trading platform's Vendor contract. GetVendorMetaData
 * describes one default Spot connection and the settings form: a connection radio, API
 * credentials, a hidden connection mode and three product switches. Connect reads those settings
 * back by group and name, builds one of three inner vendors (public, testnet or private) and
 * stores it in a field. Connect also subscribes to the inner vendor's messages. All later platform
 * calls, from OnConnected through reports, are forwarded to that stored vendor, so Connect must
 * run before any of them.
 */
using System.Net.NetworkInformation;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace GateIOVendor
{
    /// <summary>
    /// Contains all major information about Vendor and the way on how to create an instance of Vendor class
    /// </summary>
    public class GateIOVendor : Vendor
    {
        /// <summary>
        /// Inner vendor built by Connect and used by every forwarding member. It is null until
        /// Connect assigns it and is replaced by each later Connect.
        /// </summary>
        private Vendor tradingPlatformIntegrationLibraryVendor;

        /// <summary>
        /// Runs once, before the first use of GateIOVendor. It checks the locations of both the
        /// platform Core assembly and this assembly through AssemblySignature.Verify, then
        /// registers the pair with AssemblyBinding.
        /// </summary>
        static GateIOVendor()
        {
            AssemblySignature.Verify(typeof(Core).Assembly.Location);
            AssemblySignature.Verify(typeof(GateIOVendor).Assembly.Location);
            // Registration comes after both Verify calls, so it happens only if neither of them
            // throws.
            AssemblyBinding.Register(typeof(Core).Assembly, typeof(GateIOVendor).Assembly);
        }

        /// <summary>
        /// The platform calls these delegates on demand. The paths used by Connect
        /// (APIkeys/CONNECTION, Products/USE_SPOT and so on) must match the group names and item
        /// names declared here.
        /// </summary>
        public static VendorMetaData GetVendorMetaData()
        {
            return new VendorMetaData()
            {
                VendorName = Resources.VendorName, GetDefaultConnections = () =>
                {
                    // Only one default connection is produced, the Spot one. It is created through
                    // CreateDefaultConnectionInfo in the Registered state and has a single web
                    // link.
                    var connections = new List<ConnectionInfo>();

                    connections.Add(CreateDefaultConnectionInfo(typeof(GateIOVendor).Assembly, Resources.Spot, Resources.VendorName, Resources.Spot_conn, Resources.Spot, true, ConnectionState.Registered, null, new List<ConnectionInfoLink>() { new ConnectionInfoLink() { Text = Resources.WebLink_Text, URL = Resources.WebLink_URL } }));
                    return connections;
                }, GetConnectionParameters = () =>
                {
                    // The item value is the string that Connect's switch compares. Here Autodetect
                    // maps to Resources.Autodetect and Real maps to Resources.Real; a different
                    // value would match neither case.
                    SelectItem common = new SelectItem(Resources.Autodetect, Resources.Autodetect);
                    SelectItem real = new SelectItem(Resources.Real, Resources.Real);
                    // Demo and OnlyRealPrices carry the base-class constants CONNECTION_DEMO and
                    // CONNECTION_REAL. Connect compares the chosen mode against CONNECTION_DEMO.
                    SelectItem demo = new SelectItem(Resources.DemoTestnet, CONNECTION_DEMO);
                    SelectItem onlyReal = new SelectItem(Resources.OnlyRealPrices, CONNECTION_REAL);

                    // The key, secret, passphrase and mode items receive this relation. It ties
                    // them to the CONNECTION item with the Real item as the enabling value, so
                    // they are meant to be editable only when Real is picked.
                    var relation = new SettingItemRelationEnability(Vendor.CONNECTION, new object[] { real });

                    var settingsCommon = new SettingItemSeparatorGroup(loc.key(Resources.Common));

                    // The CONNECTION_MODE selector is hidden and defaults to onlyReal. Unless that
                    // default changes, Connect's Real branch always takes the mainnet private
                    // path, not the testnet path.
                    var connectionSettings = new List<SettingItem>()
                    {
                        new SettingItemGroup(
                            Resources.APIkeys,
                            new List<SettingItem>()
                            {
                                new SettingItemRadioLocalized(Vendor.CONNECTION, common, new List<SelectItem> {common, real}),

                                new SettingItemString(Resources.API_KEY, string.Empty)
                                {
                                    Text = loc.key(Resources.APIKey),
                                    Relation = relation
                                },

                                new SettingItemPassword(Resources.API_SECRET_KEY, new PasswordHolder("", true, ""))
                                {
                                    Text = loc.key(Resources.APISecretKey),
                                    Relation = relation
                                },

                                new SettingItemString(Resources.PASS_PHRASE, string.Empty)
                                {
                                    Text = loc.key(Resources.PassPhrase),
                                    Relation = relation
                                },

                                new SettingItemSelectorLocalized(Resources.CONNECTION_MODE, onlyReal, new List<SelectItem> { demo, onlyReal }) { Relation = relation, Visible = false },

                            }
                        ),

                        new SettingItemGroup(
                              Resources.Products,
                            new List<SettingItem>()
                            {
                            new SettingItemBooleanSwitcher(Resources.USE_SPOT, true)
                            {
                                Text = loc.key(Resources.UseSpot)
                            },

                            new SettingItemBooleanSwitcher(Resources.USE_USDT_Futures, true)
                            {
                                Text = loc.key(Resources.Use_USDT_Futures)
                            },

                            new SettingItemBooleanSwitcher(Resources.USE_BTC_Futures, true)
                            {
                                Text = loc.key(Resources.Use_BTC_Futures)
                            },
                            }
                        ),
                    };

                    // The radio offers only Autodetect and Real. Demo appears only as a mode of
                    // the hidden selector.
                    return connectionSettings;
                }
            };
        }

        /// <summary>
        /// Does connection to vendor
        /// </summary>
        /// <param name="connectRequestParameters">Connect up request</param>
        /// <returns>Result of connection</returns>
        public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
        {
            // Fails fast with a localized message when no network interface is up, before any
            // settings are read.
            if (!NetworkInterface.GetIsNetworkAvailable())
                return ConnectionResult.CreateFail(loc._(Resources.ConnectionFailedNetwork), null);

            // Each check below uses a type pattern, so a missing item or a value of the wrong type
            // turns into a specific failure result instead of an exception.
            var connectionSetting = connectRequestParameters.ConnectionSettings.GetItemByPath(Resources.APIkeys, Vendor.CONNECTION);

            if (!(connectionSetting?.Value is SelectItem connection))
                return ConnectionResult.CreateFail(loc._(Resources.ConnectionFailedSettings), null);

            // The three product flags are required even for the Real branch. A missing or non-bool
            // switch fails the connect before the connection type is checked.
            connectionSetting = connectRequestParameters.ConnectionSettings.GetItemByPath(Resources.Products, Resources.USE_SPOT);
            if (!(connectionSetting?.Value is bool useSpot))
                return ConnectionResult.CreateFail(loc._(Resources.ConnectionFailedUseSpot), null);

            connectionSetting = connectRequestParameters.ConnectionSettings.GetItemByPath(Resources.Products, Resources.USE_USDT_Futures);
            if (!(connectionSetting?.Value is bool useUSDTFutures))
                return ConnectionResult.CreateFail(loc._(Resources.ConnectionFailedUseUSDTFutures), null);

            connectionSetting = connectRequestParameters.ConnectionSettings.GetItemByPath(Resources.Products, Resources.USE_BTC_Futures);
            if (!(connectionSetting?.Value is bool useBTCFutures))
                return ConnectionResult.CreateFail(loc._(Resources.ConnectionFailedUseBTCFutures), null);

            // If the value is neither Autodetect nor Real, no inner vendor is built in this
            // switch.
            switch (connection.Value as string)
            {
                // Public connection: no credentials are read. The mainnet public settings carry
                // the three product flags into GateIO_Public_API_Client, which is wrapped by
                // GateIO_Public_API_Vendor.
                case Resources.Autodetect:
                    {
                        APISettings publicAPISettings = APISettingsFactory.CreatePublic(Resources.Mainnet, string.Empty, Resources.Market, Resources.BaseUrl);

                        publicAPISettings.Products.UseSpot = useSpot;
                        publicAPISettings.Products.UseUSDTFutures = useUSDTFutures;
                        publicAPISettings.Products.UseBTCFutures = useBTCFutures;

                        GateIO_Public_API_Client gateIO_Public_API_Client = new GateIO_Public_API_Client(publicAPISettings);
                        tradingPlatformIntegrationLibraryVendor = new GateIO_Public_API_Vendor(gateIO_Public_API_Client);
                    }
                    break;
                // Authenticated connection. Key, secret and passphrase are each validated in that
                // order, and the first empty one returns its own failure message.
                case Resources.Real:
                    {
                        var connectionSettings = connectRequestParameters.ConnectionSettings;

                        // These start empty, so a missing item and an item with a null value both
                        // end in the IsNullOrEmpty failure below.
                        var apiKey = string.Empty;
                        var apiSecretKey = string.Empty;
                        var passPhrase = string.Empty;

                        if (connectionSettings.GetItemByPath(Resources.APIkeys, Resources.API_KEY)?.Value != null)
                            apiKey = connectionSettings.GetItemByPath(Resources.APIkeys, Resources.API_KEY).Value.ToString();

                        if (string.IsNullOrEmpty(apiKey))
                            return ConnectionResult.CreateFail(loc._(Resources.APIKeyNullEmpty), null);

                        // The secret is stored as a PasswordHolder, not a string, so its Password
                        // is read. A null holder or a null password yields null, which the next
                        // check rejects.
                        if (connectionSettings.GetItemByPath(Resources.APIkeys, Resources.API_SECRET_KEY)?.Value != null)
                            apiSecretKey = ((PasswordHolder)connectionSettings.GetItemByPath(Resources.APIkeys, Resources.API_SECRET_KEY).Value)?.Password?.ToString();

                        if (string.IsNullOrEmpty(apiSecretKey))
                            return ConnectionResult.CreateFail(loc._(Resources.APISecretKeyNullEmpty), null);

                        if (connectionSettings.GetItemByPath(Resources.APIkeys, Resources.PASS_PHRASE)?.Value != null)
                            passPhrase = connectionSettings.GetItemByPath(Resources.APIkeys, Resources.PASS_PHRASE).Value.ToString();

                        if (string.IsNullOrEmpty(passPhrase))
                            return ConnectionResult.CreateFail(loc._(Resources.PassPhraseNullEmpty), null);

                        // Reads the hidden selector with an empty-string default. An absent item
                        // therefore fails with the connection-mode message rather than falling
                        // through to mainnet.
                        var connMode = connectionSettings.GetValueOrDefault(string.Empty, Resources.APIkeys, Resources.CONNECTION_MODE);
                        if (string.IsNullOrEmpty(connMode))
                            return ConnectionResult.CreateFail(loc._(Resources.ConnectionFailedConnectionMode), null);

                        // Example: with the default onlyReal value, connMode equals
                        // CONNECTION_REAL, the comparison is false and the else branch builds the
                        // private mainnet vendor.
                        if (connMode == CONNECTION_DEMO)
                        {
                            // Testnet path. It passes only the key and secret to
                            // TestnetAPISettings, and the product flags are not applied to these
                            // settings.
                            APISettings publicAPISettings = APISettingsFactory.CreatePublic(Resources.Demo, string.Empty, Resources.Market, Resources.BaseUrl, Resources.Testnet);

                            tradingPlatformIntegrationLibraryVendor = new GateIO_Testnet_API_Vendor(new TestnetAPISettings(apiKey, apiSecretKey, publicAPISettings));
                        }
                        else
                        {
                            // Private mainnet path. It gets the same product flags as the public
                            // path, plus all three credentials through PrivateAPISettings.
                            APISettings publicAPISettings = APISettingsFactory.CreatePrivate(Resources.Mainnet, string.Empty, Resources.Market, Resources.BaseUrl);

                            publicAPISettings.Products.UseSpot = useSpot;
                            publicAPISettings.Products.UseUSDTFutures = useUSDTFutures;
                            publicAPISettings.Products.UseBTCFutures = useBTCFutures;

                            PrivateAPISettings privateAPISettings = new PrivateAPISettings(apiKey, apiSecretKey, passPhrase, publicAPISettings);

                            tradingPlatformIntegrationLibraryVendor = new GateIO_Private_API_Vendor(privateAPISettings);
                        }
                    }
                    break;
            }

            // The handler is attached before Connect is called on the inner vendor, so messages
            // raised during its connect already reach PushMessage.
            tradingPlatformIntegrationLibraryVendor.NewMessage += this.TradingPlatformIntegrationLibraryVendor_NewMessage;
            // The platform receives the inner vendor's own ConnectionResult unchanged.
            return tradingPlatformIntegrationLibraryVendor?.Connect(connectRequestParameters);
        }

        /// <summary>
        /// Forwards the post-connect callback with its cancellation token, and does nothing if
        /// Connect never built a vendor.
        /// </summary>
        public override void OnConnected(CancellationToken token)
        {
            tradingPlatformIntegrationLibraryVendor?.OnConnected(token);
        }

        /// <summary>
        /// Stops the inner vendor first, then detaches the handler, then runs the base disconnect.
        /// The field keeps the disconnected instance until the next Connect replaces it.
        /// </summary>
        public override void Disconnect()
        {
            if (tradingPlatformIntegrationLibraryVendor != null)
            {
                tradingPlatformIntegrationLibraryVendor.Disconnect();
                // Detaching here keeps a disconnected inner vendor from pushing messages through
                // this instance.
                tradingPlatformIntegrationLibraryVendor.NewMessage -= TradingPlatformIntegrationLibraryVendor_NewMessage;
            }

            base.Disconnect();
        }

        /// <summary>
        /// Re-publishes each inner-vendor message through this vendor's PushMessage, so the
        /// platform sees it as coming from GateIOVendor.
        /// </summary>
        private void TradingPlatformIntegrationLibraryVendor_NewMessage(object? sender, VendorEventArgs e)
        {
            PushMessage(e.Message);
        }

        /// <summary>
        /// Like most forwarders below, this uses the null-conditional call, so it returns null
        /// before a successful Connect instead of throwing.
        /// </summary>
        public override PingResult Ping()
        {
            return tradingPlatformIntegrationLibraryVendor?.Ping();
        }

        #region  ImplSmallRequest

        
        /// <summary>
        /// Unlike the null-conditional forwarders, this call dereferences the field directly, so it
        /// requires that Connect has assigned an inner vendor.
        /// </summary>
        public override IList<MessageRule>? GetRules(CancellationToken token)
        {
            return tradingPlatformIntegrationLibraryVendor.GetRules(token);
        }

        /// <summary>
        /// Same precondition as GetRules: the field must already be set by Connect.
        /// </summary>
        public override IList<MessageAccount>? GetAccounts(CancellationToken token)
        {
            return tradingPlatformIntegrationLibraryVendor.GetAccounts(token);
        }

        /// <summary>
        /// Also has no null check; it relies on Connect having set the field.
        /// </summary>
        public override IList<MessageCryptoAssetBalances> GetCryptoAssetBalances(CancellationToken token)
        {
            return tradingPlatformIntegrationLibraryVendor.GetCryptoAssetBalances(token);
        }

        /// <summary>
        /// Null-conditional again: this returns null before Connect.
        /// </summary>
        public override IList<MessageSymbol>? GetSymbols(CancellationToken token)
        {
            return tradingPlatformIntegrationLibraryVendor?.GetSymbols(token);
        }

        public override MessageSymbolTypes GetSymbolTypes(CancellationToken token)
        {
            return tradingPlatformIntegrationLibraryVendor?.GetSymbolTypes(token);
        }

        public override IList<MessageAsset> GetAssets(CancellationToken token)
        {
            return tradingPlatformIntegrationLibraryVendor?.GetAssets(token);
        }

        public override IList<MessageExchange> GetExchanges(CancellationToken token)
        {
            return tradingPlatformIntegrationLibraryVendor?.GetExchanges(token);
        }

        /// <summary>
        /// Fixed by this class, not taken from the inner vendor: non-fixed symbol lists are
        /// reported as unsupported whatever vendor Connect built.
        /// </summary>
        public override bool AllowNonFixedList => false;

        public override IList<MessageSymbolInfo> GetFutureContracts(GetFutureContractsRequestParameters requestParameters)
        {
            return tradingPlatformIntegrationLibraryVendor?.GetFutureContracts(requestParameters);
        }

        /// <summary>
        /// Forwarded even though AllowNonFixedList is false; the result comes entirely from the
        /// inner vendor.
        /// </summary>
        public override MessageSymbol GetNonFixedSymbol(GetSymbolRequestParameters requestParameters)
        {
            return tradingPlatformIntegrationLibraryVendor?.GetNonFixedSymbol(requestParameters);
        }

        public override IList<MessageSymbolInfo> SearchSymbols(SearchSymbolsRequestParameters requestParameters)
        {
            return tradingPlatformIntegrationLibraryVendor?.SearchSymbols(requestParameters);
        }

        public override IList<MessageSymbolInfo> GetStrikes(GetStrikesRequestParameters requestParameters)
        {
            return tradingPlatformIntegrationLibraryVendor?.GetStrikes(requestParameters);
        }

        public override IList<MessageOptionSerie> GetOptionSeries(GetOptionSeriesRequestParameters requestParameters)
        {
            return tradingPlatformIntegrationLibraryVendor?.GetOptionSeries(requestParameters);
        }

        public override IList<OrderType> GetAllowedOrderTypes(CancellationToken token)
        {
            return tradingPlatformIntegrationLibraryVendor?.GetAllowedOrderTypes(token);
        }

        public override IList<MessageOpenOrder>? GetPendingOrders(CancellationToken token)
        {
            return tradingPlatformIntegrationLibraryVendor?.GetPendingOrders(token);
        }

        public override IList<MessageOpenPosition> GetPositions(CancellationToken token)
        {
            return tradingPlatformIntegrationLibraryVendor?.GetPositions(token);
        }

        /// <summary>
        /// PnL calculation is delegated. The result is null when no inner vendor exists.
        /// </summary>
        public override PnL? CalculatePnL(PnLRequestParameters parameters)
        {
            return tradingPlatformIntegrationLibraryVendor?.CalculatePnL(parameters);
        }

        /// <summary>
        /// The base class asks for a calculator per symbol and account. Through the as-cast, this
        /// returns null when the inner vendor does not implement IBalanceCalculatorFactory, as well
        /// as when there is none.
        /// </summary>
        protected override IBalanceCalculator CreateBalanceCalculator(Symbol symbol, Account account)
        {
            return (tradingPlatformIntegrationLibraryVendor as IBalanceCalculatorFactory)?.CreateBalanceCalculator(symbol, account);
        }

        /// <summary>
        /// Order placement, modification, cancellation and position closing all return the inner
        /// vendor's TradingOperationResult directly, or null when no inner vendor exists.
        /// </summary>
        public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters)
        {
            return tradingPlatformIntegrationLibraryVendor?.PlaceOrder(parameters);
        }

        public override TradingOperationResult ModifyOrder(ModifyOrderRequestParameters parameters)
        {
            return tradingPlatformIntegrationLibraryVendor?.ModifyOrder(parameters);
        }

        public override TradingOperationResult CancelOrder(CancelOrderRequestParameters parameters)
        {
            return tradingPlatformIntegrationLibraryVendor?.CancelOrder(parameters);
        }

        public override TradingOperationResult ClosePosition(ClosePositionRequestParameters parameters)
        {
            return tradingPlatformIntegrationLibraryVendor?.ClosePosition(parameters);
        }

        /// <summary>
        /// Subscribe and unsubscribe are fire-and-forget forwards. Quote data then arrives through
        /// the inner vendor's messages, which reach the platform via the NewMessage handler
        /// attached in Connect.
        /// </summary>
        public override void SubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            tradingPlatformIntegrationLibraryVendor?.SubscribeSymbol(parameters);
        }

        public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            tradingPlatformIntegrationLibraryVendor?.UnSubscribeSymbol(parameters);
        }

        /// <summary>
        /// History metadata and LoadHistory are both delegated, so the available periods and the
        /// bars come entirely from the inner vendor.
        /// </summary>
        public override HistoryMetadata GetHistoryMetadata(CancellationToken cancelationToken)
        {
            return tradingPlatformIntegrationLibraryVendor?.GetHistoryMetadata(cancelationToken);
        }

        public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters)
        {
            return tradingPlatformIntegrationLibraryVendor?.LoadHistory(requestParameters);
        }

        #endregion

        /// <summary>
        /// Order and trade history sit outside the region but follow the same null-conditional
        /// forwarding.
        /// </summary>
        public override IList<MessageOrderHistory>? GetOrdersHistory(OrdersHistoryRequestParameters parameters)
        {
            return tradingPlatformIntegrationLibraryVendor?.GetOrdersHistory(parameters);
        }

        public override TradesHistoryMetadata GetTradesMetadata()
        {
            return tradingPlatformIntegrationLibraryVendor?.GetTradesMetadata();
        }

        public override IList<MessageTrade>? GetTrades(TradesHistoryRequestParameters parameters)
        {
            return tradingPlatformIntegrationLibraryVendor?.GetTrades(parameters);
        }

        /// <summary>
        /// Report metadata and report generation are both forwarded, so the available report types
        /// are whatever the connected inner vendor exposes.
        /// </summary>
        public override IList<MessageReportType>? GetReportsMetaData(CancellationToken token)
        {
            return tradingPlatformIntegrationLibraryVendor?.GetReportsMetaData(token);
        }

        public override Report? GenerateReport(ReportRequestParameters reportRequestParameters)
        {
            return tradingPlatformIntegrationLibraryVendor?.GenerateReport(reportRequestParameters);
        }
    }
}
