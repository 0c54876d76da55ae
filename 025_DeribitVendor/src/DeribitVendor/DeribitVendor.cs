/*
 * Exposes a Deribit connection to the trading platform. The static constructor runs integrity
 * checks on first use of the type, GetVendorMetaData describes the default connection and its
 * settings form, and Connect reads the client id, key and mode from those settings to build an API
 * client wrapped in a DeribitInternalVendor. Every other override forwards to that inner vendor,
 * so they only do work after a Connect that passed its validation. Before that, the members using
 * ?. return null or do nothing, while the rest throw NullReferenceException. Messages raised by
 * the inner vendor reach the platform through PushMessage, which Connect subscribes.
 */
namespace DeribitVendor
{
    using 냎;
    using System;
    using System.Collections.Generic;
    using System.Net.NetworkInformation;
    using System.Threading;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Integration;

    public class DeribitVendor : Vendor
    {
        /// <summary>
        /// Null until Connect sets it. Each Connect replaces it and subscribes this instance to the
        /// new object's MessageReceived.
        /// </summary>
        private DeribitVendorBase vendor;

        private const string DeribitUrl = "https://www.deribit.com";

        /// <summary>
        /// Filled once in the static constructor and passed to CreateDefaultConnectionInfo for the
        /// default connection entry.
        /// </summary>
        private static readonly string logoPath;

        /// <summary>
        /// Runs before the type is first used. The steps run in order: set logoPath, check the
        /// signature of Core's assembly, then of this assembly, then require the two to share
        /// product name and version. Each check calls Environment.Exit(0) on failure instead of
        /// throwing, so a failed check ends the whole host process.
        /// </summary>
        static DeribitVendor()
        {
            logoPath = a.j.납();

            SignatureCheck.EnsureSigned(typeof(Core).Assembly.Location);

            SignatureCheck.EnsureSigned(typeof(DeribitVendor).Assembly.Location);

            AssemblyConsistencyCheck.EnsureSameProductAndVersion(typeof(Core).Assembly, typeof(DeribitVendor).Assembly);
        }

        /// <summary>
        /// The two lambdas are stored, not run here. Whoever reads the metadata invokes them later
        /// to get the default connection list and the settings form.
        /// </summary>
        public static VendorMetaData GetVendorMetaData()
        {
            return new VendorMetaData()
            {
                VendorName = a.j.낷(),
                GetDefaultConnections = () =>
                {
                    // A single default connection entry, created in the
                    // ConnectionState.ConnectionError state with one link.
                    return new List<ConnectionInfo>()
                    {
                        CreateDefaultConnectionInfo(
                            typeof(DeribitVendor).Assembly,
                            a.j.낷(),
                            a.j.낷(),
                            logoPath,
                            connectionState: ConnectionState.ConnectionError,
                            links: new List<ConnectionInfoLink>()
                            {
                                new ()
                                {
                                    Text = a.j.널(),
                                    URL = a.j.냢()
                                }
                            }
                        )
                    };
                },
                GetConnectionParameters = () =>
                {
                    new SelectItem(text: a.j.냙(), value: a.j.냙());

                    SelectItem customItem = new SelectItem(text: a.j.넅(), value: a.j.넅());

                    // Demo and real map to the platform's CONNECTION_DEMO and CONNECTION_REAL
                    // values. Connect compares the chosen value against CONNECTION_DEMO to pick
                    // the endpoint.
                    SelectItem demoItem = new SelectItem(text: a.j.냑(), value: Vendor.CONNECTION_DEMO);

                    SelectItem nMode = new SelectItem(text: a.j.나(), value: Vendor.CONNECTION_REAL);

                    new SettingItemRelationEnability(Vendor.CONNECTION, customItem);

                    List<SettingItem> settings = new List<SettingItem>();

                    // Three settings inside one group: a string, a password and a mode selector.
                    // Connect finds each one by the group name plus the item name, built from the
                    // same calls as here, so a name changed here must be changed there too.
                    var inner = new List<SettingItem>()
                    {
                        new SettingItemString(a.j.냣(), string.Empty)
                        {
                            Text = loc.key(a.j.넍())
                        },
                        new SettingItemPassword(a.j.냤(), new PasswordHolder(a.j.냻(), true, a.j.냻()))
                        {
                            Text = loc.key(a.j.냅()),
                        },
                        new SettingItemSelectorLocalized(a.j.너(), nMode, new List<SelectItem>() { demoItem, nMode })
                    };

                    settings.Add(new SettingItemGroup(a.j.냭(), inner));

                    return settings;
                }
            };
        }

        /// <summary>
        /// Checks, in order, network availability, the mode, the client id and the key. It returns
        /// a failed ConnectionResult at the first problem. Only when all pass does it create the
        /// inner vendor and return that vendor's own Connect result.
        /// </summary>
        public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
        {
            if (!NetworkInterface.GetIsNetworkAvailable())
            {
                return ConnectionResult.CreateFail(loc._(a.j.냂(), arg: a.j.낤()));
            }

            string clientId = string.Empty;

            string clientKey = string.Empty;

            var connectionSettings = connectRequestParameters.ConnectionSettings;

            var item = connectionSettings.GetItemByPath(a.j.냭(), CONNECTION);

            item = connectionSettings.GetItemByPath(a.j.냭(), a.j.너());

            // Fails when the mode item is absent or its value is not a SelectItem. The pattern
            // also binds nMode, which the endpoint choice below uses.
            if (!(item?.Value is SelectItem nMode))
            {
                return ConnectionResult.CreateFail(loc._(a.j.난(), arg: a.j.낤()));
            }

            bool foo = true;
            if (foo)
            {
                item = connectionSettings.GetItemByPath(a.j.냭(), a.j.냣());
                if (item != null)
                {
                    clientId = item.Value.ToString();
                }

                if (string.IsNullOrEmpty(clientId))
                {
                    return ConnectionResult.CreateFail(loc._(a.j.넎(), arg: a.j.낤()));
                }

                item = connectionSettings.GetItemByPath(a.j.냭(), a.j.냤());
                if (item != null)
                {
                    // A value that is not a PasswordHolder, or a null password, leaves clientKey
                    // null, and the next check rejects that as empty.
                    clientKey = (item.Value as PasswordHolder)?.Password?.ToString();
                }

                if (string.IsNullOrEmpty(clientKey))
                {
                    return ConnectionResult.CreateFail(loc._(a.j.냡(), arg: a.j.낤()));
                }
            }

            // Example: a mode value equal to CONNECTION_DEMO selects the first address. Any other
            // value, such as CONNECTION_REAL, selects the second.
            string uri = (foo && nMode.Value.ToString() == CONNECTION_DEMO) 
                ? a.j.낗() 
                : a.j.낙();

            // Each Connect builds a fresh client and inner vendor from these credentials,
            // replacing any previous one.
            vendor = new DeribitInternalVendor(new DeribitApiClient(uri, clientId, clientKey));

            // Subscribed before the inner Connect runs, so messages raised during connection
            // already reach the platform.
            vendor.MessageReceived += new Action<Message>(this.PushMessage);

            return vendor?.Connect(connectRequestParameters);
        }

        /// <summary>
        /// Called after connecting. It does nothing while no inner vendor exists.
        /// </summary>
        public override void OnConnected(CancellationToken token)
        {
            vendor?.OnConnected(token);
        }

        public override void Disconnect()
        {
            vendor?.Disconnect();
        }

        /// <summary>
        /// Like the other forwards without ?., this throws NullReferenceException if called before
        /// Connect has created the inner vendor.
        /// </summary>
        public override PingResult Ping()
        {
            return vendor.Ping();
        }

        public override IList<MessageRule> GetRules(CancellationToken token)
        {
            return vendor.GetRules(token);
        }

        public override IList<MessageAccount> GetAccounts(CancellationToken token)
        {
            return vendor.GetAccounts(token);
        }

        public override IList<MessageCryptoAssetBalances> GetCryptoAssetBalances(CancellationToken token)
        {
            return vendor.GetCryptoAssetBalances(token);
        }

        public override PnL CalculatePnL(PnLRequestParameters parameters)
        {
            return vendor.CalculatePnL(parameters);
        }

        #region Placing order methods

        public override IList<MessageSymbol> GetSymbols(CancellationToken token)
        {
            return vendor.GetSymbols(token);
        }

        public override MessageSymbolTypes GetSymbolTypes(CancellationToken token)
        {
            return vendor.GetSymbolTypes(token);
        }

        public override IList<MessageAsset> GetAssets(CancellationToken token)
        {
            return vendor.GetAssets(token);
        }

        public override IList<MessageExchange> GetExchanges(CancellationToken token)
        {
            return vendor.GetExchanges(token);
        }

        /// <summary>
        /// Returns true, letting symbols be requested outside GetSymbols through the option series,
        /// futures, strikes, non-fixed symbol and search lookups below.
        /// </summary>
        public override bool AllowNonFixedList => true;

        public override IList<MessageOptionSerie> GetOptionSeries(GetOptionSeriesRequestParameters requestParameters)
        {
            return vendor.GetOptionSeries(requestParameters);
        }

        public override IList<MessageSymbolInfo> GetFutureContracts(GetFutureContractsRequestParameters requestParameters)
        {
            return vendor.GetFutureContracts(requestParameters);
        }

        public override IList<MessageSymbolInfo> GetStrikes(GetStrikesRequestParameters requestParameters)
        {
            return vendor.GetStrikes(requestParameters);
        }

        public override MessageSymbol GetNonFixedSymbol(GetSymbolRequestParameters requestParameters)
        {
            return vendor.GetNonFixedSymbol(requestParameters);
        }

        public override IList<MessageSymbolInfo> SearchSymbols(SearchSymbolsRequestParameters requestParameters)
        {
            return vendor.SearchSymbols(requestParameters);
        }

        public override IList<OrderType> GetAllowedOrderTypes(CancellationToken token)
        {
            return vendor?.GetAllowedOrderTypes(token);
        }

        /// <summary>
        /// Gives null when no inner vendor exists or when it does not implement
        /// IBalanceCalculatorFactory.
        /// </summary>
        protected override IBalanceCalculator CreateBalanceCalculator(Symbol symbol, Account account)
        {
            return (vendor as IBalanceCalculatorFactory)?.CreateBalanceCalculator(symbol, account);
        }

        public override IList<MessageOpenOrder> GetPendingOrders(CancellationToken token)
        {
            return vendor?.GetPendingOrders(token);
        }

        public override IList<MessageOpenPosition> GetPositions(CancellationToken token)
        {
            return vendor?.GetPositions(token);
        }

        public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters)
        {
            return vendor?.PlaceOrder(parameters);
        }

        public override TradingOperationResult ModifyOrder(ModifyOrderRequestParameters parameters)
        {
            return vendor?.ModifyOrder(parameters);
        }

        public override TradingOperationResult CancelOrder(CancelOrderRequestParameters parameters)
        {
            return vendor?.CancelOrder(parameters);
        }

        public override TradingOperationResult ClosePosition(ClosePositionRequestParameters parameters)
        {
            return vendor?.ClosePosition(parameters);
        }

        #endregion Placing order methods

        #region Trades Methods

        public override TradesHistoryMetadata GetTradesMetadata()
        {
            return vendor?.GetTradesMetadata();
        }

        public override IList<MessageTrade> GetTrades(TradesHistoryRequestParameters parameters)
        {
            return vendor?.GetTrades(parameters);
        }

        #endregion Trades Methods

        #region //// Quote methods ////

        /// <summary>
        /// Requires a connected inner vendor, because there is no null check here or in
        /// UnSubscribeSymbol.
        /// </summary>
        public override void SubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            vendor.SubscribeSymbol(parameters);
        }

        public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            vendor.UnSubscribeSymbol(parameters);
        }

        #endregion Quote methods

        #region //// History methods ////

        /// <summary>
        /// Returns null before Connect, whereas LoadHistory below throws in that case.
        /// </summary>
        public override HistoryMetadata GetHistoryMetadata(CancellationToken cancelationToken) 
            => vendor?.GetHistoryMetadata(cancelationToken);

        public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters) 
            => vendor.LoadHistory(requestParameters);

        #endregion //// History methods ////

        #region Reports

        public override IList<MessageReportType> GetReportsMetaData(CancellationToken token)
        {
            return vendor?.GetReportsMetaData(token);
        }

        public override Report GenerateReport(ReportRequestParameters reportRequestParameters)
        {
            return vendor?.GenerateReport(reportRequestParameters);
        }

        #endregion Reports

        #region Other requests

        /// <summary>
        /// Dropped without effect when not connected.
        /// </summary>
        public override void SendCustomRequest(RequestParameters parameters)
        {
            vendor?.SendCustomRequest(parameters);
        }

        #endregion Other requests
    }
}
