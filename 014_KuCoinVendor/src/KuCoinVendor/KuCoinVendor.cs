/*
 * Connects the trading platform to the exchange by choosing an adapter at connect time and
 * forwarding every platform request to it. GetVendorMetaData describes the default connection and
 * the settings form: a connection-type radio, credential fields enabled only for the Derivatives
 * type, switches for which markets to load, and a PnL source selector. Connect reads those
 * settings and builds one client-settings entry per enabled market. It wraps them in a public or
 * an authenticated adapter stored in _vendor and subscribes to that adapter's messages, which are
 * re-pushed to the platform. Connect must run before the other members, which read _vendor;
 * Disconnect detaches the message handler.
 */
namespace KuCoinVendor
{
    using API;
    using Hub;
    using System.Collections.Generic;
    using System.Runtime.CompilerServices;
    using System.Linq;
    using System.Net.NetworkInformation;
    using System.Threading;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Integration;
    using TradingPlatform.BusinessLayer.Utils;
    using PnLCalcualtionSource = API.KuCoinPnLCalcualtionSource;

    public class KuCoinVendor : Vendor
    {
        /// <summary>
        /// Adapter built by Connect and replaced on each call; every override below delegates to
        /// it.
        /// </summary>
        private TradingPlatform.BusinessLayer.Integration.Vendor _vendor;
        /// <summary>
        /// Wallet asset, created only in the Derivatives branch of Connect; GetAssets appends it to
        /// the adapter's asset list.
        /// </summary>
        private KuCoinAsset _credentials;
        
        
        /// <summary>
        /// A static constructor runs once, before any member of the type is first used, so these
        /// validators receive the assembly locations of the platform core and of this vendor before
        /// any connection is made.
        /// </summary>
        static KuCoinVendor()
        {
            SignatureValidator.Validate(typeof(TradingPlatform.BusinessLayer.Core).Assembly.Location);
            SignatureValidator.Validate(typeof(KuCoinVendor).Assembly.Location);
            AssemblyPublisherValidator.Validate(typeof(Core).Assembly, typeof(KuCoinVendor).Assembly);
        }

        /// <summary>
        /// The two lambdas run only when the platform invokes them, so every call to
        /// GetConnectionParameters builds a fresh settings list.
        /// </summary>
        public static VendorMetaData GetVendorMetaData()
        {
            return new VendorMetaData
            {
                VendorName = Strings.VendorName,
                GetDefaultConnections = () => new List<ConnectionInfo>()
                {
                    CreateDefaultConnectionInfo(type: typeof(KuCoinVendor).Assembly, id: Strings.VendorName, name: Strings.VendorName, description: Strings.DefaultDescription, state: ConnectionState.Release, links: new List<ConnectionInfoLink>()
                    {
                        new ConnectionInfoLink()
                        {
                            Text = Strings.InfoLinkText,
                            URL = Strings.InfoLinkUrl
                        }
                    })
                },
                GetConnectionParameters = () =>
                {
                    // Text and value are both Strings.Spot; Connect switches on this value string,
                    // so it must stay equal to the case label there.
                    var connectionTypeSpot = new SelectItem(
                        Strings.Spot,
                        Strings.Spot);
                    // Same rule as the spot item: its value must match the Derivatives case label
                    // in Connect.
                    var connectionTypeDerivatives = new SelectItem(
                        Strings.Derivatives,
                        Strings.Derivatives);

                    // Fields carrying this relation are editable only while the CONNECTION radio
                    // holds the derivatives item, and Connect reads them only in its Derivatives
                    // branch.
                    var derivativesCondition = new SettingItemRelationEnability(
                        Vendor.CONNECTION,
                        new object[] { connectionTypeDerivatives });

                    // The sort indexes 100 and 200 place the spot and margin switches ahead of the
                    // futures switch and the PnL selector inside the trading data group.
                    var credsGroup = new SettingItemSeparatorGroup(Strings.SpotUrl, 100);
                    var tradingDataGroup = new SettingItemSeparatorGroup(Strings.FutUrl, 200);

                    // Connect looks each setting up by the pair group name and setting name, so
                    // renaming any group or setting here also requires changing the matching
                    // GetItemByPath or GetVisibleValueOrDefault path in Connect.
                    return new List<SettingItem>()
                    {
                        new SettingItemGroup(
                            Strings.Credentials,
                            new List<SettingItem>()
                            {
                                new SettingItemRadioLocalized(
                                    Vendor.CONNECTION,
                                    connectionTypeSpot,
                                    new List<SelectItem>()
                                    {
                                        connectionTypeSpot,
                                        connectionTypeDerivatives
                                    },
                                    0),
                                new SettingItemString(
                                    Strings.ApiKey,
                                    string.Empty,
                                    0)
                                {
                                    Text = loc.key($"{Strings.ApiKey}:"),
                                    Relation = derivativesCondition
                                },
                                new SettingItemPassword(
                                    Strings.Secret,
                                    new PasswordHolder(Strings.Char, true, Strings.Char),
                                    0)
                                {
                                    Text = loc.key($"{Strings.Secret}:"),
                                    Relation = derivativesCondition
                                },

                                new SettingItemPassword(
                                    Strings.Passphrase,
                                    new PasswordHolder(Strings.Char, true, Strings.Char),
                                    0)
                                {
                                    Text = loc.key($"{Strings.Passphrase}:"),
                                    Relation = derivativesCondition
                                }
                            },
                            0),

                        new SettingItemGroup(
                            Strings.TradingData,
                            new List<SettingItem>()
                            {
                                new SettingItemBooleanSwitcher(
                                    Strings.SpotUrl,
                                    true,
                                    0)
                                {
                                    // The spot switch defaults to true; the margin switch below is
                                    // visible only while this switch is true, and its value is
                                    // passed only to the private spot client.
                                    Text = loc._(Strings.UseRealtimeData),
                                    SeparatorGroup = credsGroup
                                },
                                new SettingItemBooleanSwitcher(
                                    Strings.MarginUrl,
                                    true,
                                    0)
                                {
                                    SeparatorGroup = credsGroup,
                                    Text = loc._(Strings.MarginTradingData),
                                    Relation = new SettingItemRelationVisibility(
                                        Strings.SpotUrl,
                                        new object[] { true })
                                },
                                new SettingItemBooleanSwitcher(
                                    Strings.FutUrl,
                                    true,
                                    0)
                                {
                                    Text = loc._(Strings.FutureDerivatives),
                                    SeparatorGroup = tradingDataGroup
                                },

                                                                new SettingItemSelectorLocalized(Strings.Passphrase, new SelectItem(Strings.Char, 0), new List<SelectItem>()
                                {
                                    new SelectItem(PnLCalcualtionSource.MarkPrice.GetDescription(), (int)KuCoinPnLCalcualtionSource.MarkPrice),
                                    new SelectItem(PnLCalcualtionSource.LastPrice.GetDescription(), (int)KuCoinPnLCalcualtionSource.LastPrice),
                                })
                                {
                                    // Each option's value is the int of a
                                    // KuCoinPnLCalcualtionSource member. This selector is named
                                    // Strings.Passphrase like the password field, but it sits
                                    // under Strings.TradingData, and that group path is what
                                    // Connect uses to read PnLCalculationSource.
                                    Text = loc._(Strings.PnLSource),
                                    SeparatorGroup = tradingDataGroup
                                }
                            },
                            sortIndex: 0)
                    };
                }
            };
        }

        /// <summary>
        /// Checks run in a fixed order: network, connection type, market flags, then the
        /// credentials of the Derivatives branch. The first failure returns a localized fail result
        /// before any adapter is created.
        /// </summary>
        public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
        {
            // Fails fast when no network interface is up, before any setting is read.
            if (!NetworkInterface.GetIsNetworkAvailable())
            {
                return ConnectionResult.CreateFail(loc.@_(Strings.NoInternet), null);
            }
            var connection = connectRequestParameters.ConnectionSettings.GetItemByPath(Strings.Credentials, Vendor.CONNECTION);
            // The property pattern fails both when the item is missing and when its value is not a
            // SelectItem; on success it binds connectionType.
            if (connection is not { Value: SelectItem connectionType })
            {
                return ConnectionResult.CreateFail(loc.@_(Strings.WrongConnectionType), null);
            }

            // Each market flag defaults to true when its setting item is absent; when present, its
            // Value is cast straight to bool.
            bool spot = true;
            var spotURL = connectRequestParameters.ConnectionSettings.GetItemByPath(Strings.TradingData, Strings.SpotUrl);
            if (spotURL != null)
                spot = (bool)spotURL.Value;

            bool margin = true;
            var marginUrl = connectRequestParameters.ConnectionSettings.GetItemByPath(Strings.TradingData, Strings.MarginUrl);
            if (marginUrl != null)
                margin = (bool)marginUrl.Value;

            bool fut = true;
            var futUrl = connectRequestParameters.ConnectionSettings.GetItemByPath(Strings.TradingData, Strings.FutUrl);
            if (futUrl != null)
                fut = (bool)futUrl.Value;

            // At least one of spot or futures data must be on; margin alone does not count, so
            // spot false, margin true and futures false still fails here.
            if (!fut && !spot)
            {
                return ConnectionResult.CreateFail(loc.@_(Strings.WrongTradingDataTypeCombination), null);
            }

            // Dispatches on the value string of the selected radio item, which GetVendorMetaData
            // sets to the same constants as these labels.
            switch (connectionType.Value as string)
            {
                // Unauthenticated clients only: no credentials are read, and the margin flag is
                // ignored.
                case Strings.Spot:
                    {
                        var settings = new List<IClientSettings>();

                        if (spot)
                        {
                            // Public spot client built from the production spot settings.
                            var publicSpot = new APIClientPublicRESTSettings(new PublicApiMarket.MarketSpot(Settings.ProductionSpotClientSettings));
                            settings.Add(publicSpot);
                        }

                        if (fut)
                        {
                            // Public derivatives client built from the production derivatives
                            // settings.
                            var publicDerivative = new KuCoinPublicDerivativeClientSettings(new PublicApiMarket.MarketDerivative(Settings.ProductionDerivativeClientSettings));
                            settings.Add(publicDerivative);
                        }

                        // The array holds one or two entries, since the flag check above rules out
                        // both being off.
                        this._vendor = new PublicApiClientAdapter(settings.ToArray());
                        break;
                    }
                // Authenticated clients, one for each enabled market, all sharing the key, secret
                // and passphrase entered in the credentials group.
                case Strings.Derivatives:
                    {
                        List<IClientSettings> settings = new();
                        var connectionSettings = connectRequestParameters.ConnectionSettings;

                        // Wallet asset with a fixed Id and a localized name; GetAssets adds it to
                        // the asset list.
                        this._credentials = new KuCoinAsset
                        {
                            Id = Strings.KuCoinTitle,
                            Name = loc.key(Strings.KuCoinTitle)
                        };

                        // Each credential is checked in turn, and the first empty one ends Connect
                        // with its own message, so an empty key and an empty secret report only
                        // EmptyApi.
                        string apiKey = connectionSettings.GetVisibleValueOrDefault<string>(
                            defaultValue: string.Empty,
                            Strings.Credentials, Strings.ApiKey);

                        if (string.IsNullOrEmpty(apiKey))
                        {
                            return ConnectionResult.CreateFail(loc.@_(Strings.EmptyApi), null);
                        }

                        string secret = connectionSettings.GetVisibleValueOrDefault<string>(
                            defaultValue: string.Empty,
                            Strings.Credentials, Strings.Secret);

                        if (string.IsNullOrEmpty(secret))
                        {
                            return ConnectionResult.CreateFail(loc.@_(Strings.EmptySecret), null);
                        }

                        string passphrase = connectionSettings.GetVisibleValueOrDefault<string>(
                            defaultValue: string.Empty,
                            Strings.Credentials, Strings.Passphrase);

                        if (string.IsNullOrEmpty(passphrase))
                        {
                            return ConnectionResult.CreateFail(loc.@_(Strings.EmptyPassphrase), null);
                        }

                        if (spot)
                        {
                            // Spot credentials pair the keys with the production spot settings;
                            // the margin flag reaches the spot client here.
                            var credsSpot = new KuCoinCredentials(apiKey, secret, passphrase, Settings.ProductionSpotClientSettings);
                            var privateSpot = new KuCoinPrivateSpotClientSettings(this._credentials, credsSpot, margin);
                            settings.Add(privateSpot);
                        }

                        if (fut)
                        {
                            // Derivative credentials pair the same keys with the production
                            // derivatives settings; the PnL source defaults to MarkPrice when the
                            // selector value is not found.
                            var credsDerivative = new KuCoinDerivativeCredentials(apiKey, secret, passphrase, Settings.ProductionDerivativeClientSettings);
                            var privateDerivative = new KuCoinDerivativeClientSettings(this._credentials, credsDerivative)
                            {
                                PnLCalculationSource = connectionSettings.GetVisibleValueOrDefault(PnLCalcualtionSource.MarkPrice, Strings.TradingData, Strings.Passphrase)
                            };
                            settings.Add(privateDerivative);
                        }

                        this._vendor = new PrivateApiClientAdapter(settings.ToArray());
                        break;
                    }
            }

            // Attaching before calling Connect lets messages raised during the adapter's connect
            // reach the platform.
            this._vendor!.NewMessage += this.OnNewMessage;
            // The platform receives the adapter's own ConnectionResult.
            return this._vendor?.Connect(connectRequestParameters)!;
        }

        /// <summary>
        /// Forwarded to the adapter once the platform reports the connection as established; does
        /// nothing while no adapter exists.
        /// </summary>
        public override void OnConnected(CancellationToken token) => this._vendor?.OnConnected(token);

        /// <summary>
        /// The adapter disconnects before the handler is removed, so messages raised while it shuts
        /// down are still forwarded; base.Disconnect runs even when no adapter was built.
        /// </summary>
        public override void Disconnect()
        {
            if (this._vendor != null)
            {
                this._vendor.Disconnect();
                this._vendor.NewMessage -= this.OnNewMessage;
            }

            base.Disconnect();
        }

        public override PingResult Ping() => this._vendor?.Ping();

        /// <summary>
        /// Re-raises every adapter message through the platform's PushMessage.
        /// </summary>
        private void OnNewMessage(object sender, VendorEventArgs args) => this.PushMessage(args.Message);

        /// <summary>
        /// Unlike most forwards here, this one and the next two use ! rather than ?., so they
        /// dereference _vendor directly.
        /// </summary>
        public override IList<MessageRule> GetRules(CancellationToken token) => this._vendor!.GetRules(token);

        public override IList<MessageAccount> GetAccounts(CancellationToken token) => this._vendor!.GetAccounts(token);

        public override IList<MessageCryptoAssetBalances> GetCryptoAssetBalances(CancellationToken token) => this._vendor!.GetCryptoAssetBalances(token);

        /// <summary>
        /// Returns null through ?. while no adapter exists; the remaining forwards behave the same
        /// way.
        /// </summary>
        public override IList<MessageSymbol> GetSymbols(CancellationToken token) => this._vendor?.GetSymbols(token);

        public override MessageSymbolTypes GetSymbolTypes(CancellationToken token) => this._vendor?.GetSymbolTypes(token);

        /// <summary>
        /// Takes the adapter's assets and appends the wallet asset only when no entry shares its
        /// Id. For example, with assets A and B returned and a wallet Id of W, the list becomes A,
        /// B, W; if the adapter already returned an asset with Id W, nothing is added.
        /// </summary>
        public override IList<MessageAsset> GetAssets(CancellationToken token)
        {
            List<MessageAsset> list = this._vendor?.GetAssets(token).ToList();
            if (this._credentials != null)
            {
                MessageAsset wallet = this._credentials.ToMessageAsset();
                if (list.All((MessageAsset item) => item.Id != wallet.Id))
                {
                    list.Add(wallet);
                }
            }

            return list;
        }

        public override IList<MessageExchange> GetExchanges(CancellationToken token) => this._vendor?.GetExchanges(token);

        /// <summary>
        /// Reports false while no adapter exists, instead of null.
        /// </summary>
        public override bool AllowNonFixedList => this._vendor?.AllowNonFixedList ?? false;

        public override IList<MessageSymbolInfo> GetFutureContracts(GetFutureContractsRequestParameters requestParameters) => this._vendor?.GetFutureContracts(requestParameters);

        public override MessageSymbol GetNonFixedSymbol(GetSymbolRequestParameters requestParameters) => this._vendor?.GetNonFixedSymbol(requestParameters);

        public override IList<MessageSymbolInfo> SearchSymbols(SearchSymbolsRequestParameters requestParameters) => this._vendor?.SearchSymbols(requestParameters);

        public override IList<MessageSymbolInfo> GetStrikes(GetStrikesRequestParameters requestParameters) => this._vendor?.GetStrikes(requestParameters);

        public override IList<MessageOptionSerie> GetOptionSeries(GetOptionSeriesRequestParameters requestParameters) => this._vendor?.GetOptionSeries(requestParameters);

        /// <summary>
        /// Order types come from the adapter, so they reflect the clients built by Connect.
        /// </summary>
        public override IList<OrderType> GetAllowedOrderTypes(CancellationToken token) => this._vendor?.GetAllowedOrderTypes(token);

        public override IList<MessageOpenOrder> GetPendingOrders(CancellationToken token) => this._vendor?.GetPendingOrders(token);

        public override IList<MessageOpenPosition> GetPositions(CancellationToken token) => this._vendor?.GetPositions(token);

        /// <summary>
        /// PnL is computed by the adapter; for derivatives it depends on the PnL source chosen at
        /// connect time.
        /// </summary>
        public override PnL CalculatePnL(PnLRequestParameters parameters) => this._vendor?.CalculatePnL(parameters);

        /// <summary>
        /// Trading calls such as this one and the next three return null while no adapter exists,
        /// rather than a failed TradingOperationResult.
        /// </summary>
        public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters) => this._vendor?.PlaceOrder(parameters);

        public override TradingOperationResult ModifyOrder(ModifyOrderRequestParameters parameters) => this._vendor?.ModifyOrder(parameters);

        public override TradingOperationResult CancelOrder(CancelOrderRequestParameters parameters) => this._vendor?.CancelOrder(parameters);

        public override TradingOperationResult ClosePosition(ClosePositionRequestParameters parameters) => this._vendor?.ClosePosition(parameters);

        /// <summary>
        /// Subscription requests are dropped silently while no adapter exists.
        /// </summary>
        public override void SubscribeSymbol(SubscribeQuotesParameters parameters) => this._vendor?.SubscribeSymbol(parameters);

        public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters) => this._vendor?.UnSubscribeSymbol(parameters);

        public override HistoryMetadata GetHistoryMetadata(CancellationToken cancelationToken) => this._vendor?.GetHistoryMetadata(cancelationToken);

        /// <summary>
        /// History loading is answered entirely by the adapter.
        /// </summary>
        public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters) => this._vendor?.LoadHistory(requestParameters);

        public override IList<MessageReportType> GetReportsMetaData(CancellationToken token) => this._vendor?.GetReportsMetaData(token);

        /// <summary>
        /// Report generation is handled entirely by the adapter, using the report types it lists in
        /// GetReportsMetaData.
        /// </summary>
        public override Report GenerateReport(ReportRequestParameters reportRequestParameters) => this._vendor?.GenerateReport(reportRequestParameters);

        public override TradesHistoryMetadata GetTradesMetadata() => this._vendor?.GetTradesMetadata();

        /// <summary>
        /// Trade history is answered by the adapter; null while no adapter exists.
        /// </summary>
        public override IList<MessageTrade> GetTrades(TradesHistoryRequestParameters parameters) => this._vendor?.GetTrades(parameters);

        public override IList<MessageOrderHistory> GetOrdersHistory(OrdersHistoryRequestParameters parameters) => this._vendor?.GetOrdersHistory(parameters);
    }
}
