/*
 * Vendor entry point that chooses, at connect time, between the simulated vendor and the real
 * DxFeed vendor from the connection radio setting. After that choice it forwards nearly every
 * platform call to the chosen vendor. GetVendorMetaData describes one default connection: a login
 * group with that radio and user and password fields, plus vendor settings followed by the
 * simulator's own connection parameters. Before Connect has chosen a vendor, most forwarded
 * members return null or do nothing through null-conditional calls. Messages from the chosen
 * vendor are hooked to PushMessage so they are raised from this vendor.
 */
using System.Reflection;
using System.Runtime.InteropServices;
using DxFeedVendor;
using DxFeedVendor.Common;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingEmulator.TradingSimulationWithExternalSorce;
using DxFeedVendor.API;
using com.dxfeed.api.data;
namespace DxFeedVendor
{
    public class DxFeedVendor : Vendor
    {
        #region Private fields
        /// <summary>
        /// Null until a Connect finds the demo or real choice; a later Connect with a valid choice
        /// replaces it.
        /// </summary>
        private Vendor _underlyingVendor;
        private bool _skipLicenseCheckOnConnect;
        #endregion
        #region Static

        /// <summary>
        /// Runs once, before the type is first used, so these resolving registrations are in place
        /// before any metadata is built or any connection is made.
        /// </summary>
        static DxFeedVendor()
        {
            AOL2.RegisterResolvingEvent(typeof(Core).Assembly.Location);
            AOL2.RegisterResolvingEvent(typeof(DxFeedVendor).Assembly.Location);
            AOL.RegisterResolvingEvent(typeof(Core).Assembly, typeof(DxFeedVendor).Assembly);

        }
        #endregion

        #region Public

        public bool SkipLicenseCheckOnConnect
        {
            get => _skipLicenseCheckOnConnect;
            set => _skipLicenseCheckOnConnect = value;
        }
        /// <summary>
        /// Copied into DxFeedRealVendor only when Connect creates it; changing it afterwards does
        /// not reach a vendor that already exists.
        /// </summary>
        public bool ApplyStocksLotSize { get; set; } = true;

        /// <summary>
        /// The connection list and the parameter list are local functions handed over as delegates,
        /// so each is built fresh every time the platform invokes it.
        /// </summary>
        public static VendorMetaData GetVendorMetaData()
        {
            IList<ConnectionInfo> getDefaultConnections()
            {
                // The values CONNECTION_DEMO and CONNECTION_REAL are what Connect compares against
                // to pick the simulated or the real vendor.
                var demoItem = new SelectItem(a.z.낚냌(), CONNECTION_DEMO);
                var realItem = new SelectItem(a.z.낚냊(), CONNECTION_REAL);
                // The user and password fields that carry this relation are enabled only while the
                // real item is selected.
                var realRelation = new SettingItemRelationEnability(CONNECTION, new object[] { realItem });

                var links = new List<ConnectionInfoLink>
                {
                    new ConnectionInfoLink { Text = a.z.낚냛(), URL = a.z.낚낧() }
                };

                // The radio defaults to the real item, so a new connection starts with the login
                // fields enabled.
                var loginItems = new List<SettingItem>
                {
                    new SettingItemRadioLocalized(CONNECTION, realItem, new List<SelectItem> { demoItem, realItem }),
                    new SettingItemString(LOGIN_PARAMETER_USER, string.Empty)
                    {
                        Text = loc.key(a.z.낚넂()),
                        Relation = realRelation
                    },
                    new SettingItemPassword(LOGIN_PARAMETER_PASSWORD, new PasswordHolder(a.z.낺낺(), true, a.z.낺낺()))
                    {
                        Text = loc.key(a.z.낚냏()),
                        Relation = realRelation
                    }
                };

                // The group name must stay equal to the first path segment that Connect passes to
                // GetItemByPath, or Connect cannot find the radio and chooses no vendor.
                var settings = new List<SettingItem>
                {
                    new SettingItemGroup(a.z.냎냙(), loginItems)
                };

                // The list holds a single default connection, built from this assembly and
                // starting in the Disconnected state.
                return new List<ConnectionInfo>
                {
                    CreateDefaultConnectionInfo(typeof(DxFeedVendor).Assembly, a.z.냕(), a.z.냕(), a.z.낚냲(), a.z.냕(), true, ConnectionState.Disconnected, settings, links)
                };
            }

            IList<SettingItem> getConnectionParameters()
            {
                var connectionParams = new List<SettingItem>();

                // Each selector's default value is also the first of its choices.
                var vendorSettings = new List<SettingItem>
                {
                    new SettingItemString(a.z.낚냢(), a.z.낚냙()),
                    new SettingItemString(a.z.낚넅(), a.z.낚냑()),
                    new SettingItemSelector(a.z.낚나(), a.z.낚넍(), new[] { a.z.낚넍(), a.z.낚냅() }),
                    new SettingItemSelector(a.z.낚낞(), a.z.낚낮(), new[] { a.z.낚낮(), a.z.냸낿() }),
                    new SettingItemSelector(a.z.냸낒(), a.z.냸낭(), new[] { a.z.냸낭(), a.z.냸넌() })
                    {
                        Text = loc._(a.z.냸낒(), null, a.z.냎냢())
                    },
                    new SettingItemBoolean(a.z.냸냶(), false)
                    {
                        Text = loc._(a.z.냸냎(), null, a.z.냎냢())
                    }
                };

                var vendorGroup = new SettingItemGroup(a.z.낚널(), vendorSettings);

                connectionParams.Add(vendorGroup);
                // The simulator's parameters come after the vendor group, so the demo mode has its
                // settings in the same parameter list.
                connectionParams.AddRange(TradingSimulatorWithSourceVendor.GetVendorMetaData().GetConnectionParameters());

                return connectionParams;
            }

            var vendorMetaData = new VendorMetaData
            {
                VendorName = a.z.냕(),
                GetDefaultConnections = getDefaultConnections,
                GetConnectionParameters = getConnectionParameters
            };

            return vendorMetaData;
        }
        public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
        {
            var settings = connectRequestParameters.ConnectionSettings;

            // Fails before any vendor is created when the system reports no available network
            // interface.
            if (!System.Net.NetworkInformation.NetworkInterface.GetIsNetworkAvailable())
                return ConnectionResult.CreateFail(loc._(a.z.냎널(), null, a.z.냎냢()));

            // If the radio is missing or its value is neither demo nor real, _underlyingVendor
            // keeps its previous value, which is null on the first Connect, and the method then
            // returns null.
            var connectionSetting = settings.GetItemByPath(a.z.냎냙(), Vendor.CONNECTION);
            if (connectionSetting != null)
            {
                // Expects the radio's value to be a SelectItem; any other type makes this cast
                // throw.
                var connection = ((SelectItem)connectionSetting.Value).Value.ToString();

                if (connection.Equals(CONNECTION_DEMO))
                {
                    _underlyingVendor = new DXFeedSimulatedVendor();
                }
                else if (connection.Equals(CONNECTION_REAL))
                {
                    _underlyingVendor = new DxFeedRealVendor() { ApplyStocksLotSize = ApplyStocksLotSize };
                }
            }

            // The real vendor is hooked through DxFeedCommonVendor's event and the simulated one
            // through its own hiding NewMessage event, which carries both its source's and its
            // simulator's messages.
            if (_underlyingVendor is DxFeedCommonVendor real)
            {
                real.NewMessage += PushMessage;
            }
            else if(_underlyingVendor is DXFeedSimulatedVendor simulated)
            {
                simulated.NewMessage += PushMessage;
            }

            // The chosen vendor's connection result is returned as is; it is null when no vendor
            // was chosen.
            return _underlyingVendor?.Connect(connectRequestParameters);
        }
        private void OnMessage(object sender, VendorEventArgs args)
        {
            PushMessage(args.Message);
        }

        public override PingResult Ping()
        {
            // Null before a vendor is chosen.
            return _underlyingVendor?.Ping();
        }
			
        public override void Disconnect()
        {
            _underlyingVendor?.Disconnect();
        }

        public override IList<MessageRule> GetRules(CancellationToken token)
        {
            return _underlyingVendor?.GetRules(token);
        }

        public override IList<OrderType> GetAllowedOrderTypes(CancellationToken token)
        {
            return _underlyingVendor.GetAllowedOrderTypes(token);
        }

        public override IList<MessageSymbol> GetSymbols(CancellationToken token)
        {
            return _underlyingVendor?.GetSymbols(token);
        }

        public override IList<MessageExchange> GetExchanges(CancellationToken token)
        {
            return _underlyingVendor?.GetExchanges(token);
        }

        public override IList<MessageAsset> GetAssets(CancellationToken token)
        {
            return _underlyingVendor?.GetAssets(token);
        }

        public override MessageSymbolTypes GetSymbolTypes(CancellationToken token)
        {
            return _underlyingVendor?.GetSymbolTypes(token);
        }

        public override IList<MessageSessionsContainer> GetSessions(CancellationToken token)
        {
            return _underlyingVendor?.GetSessions(token);
        }

        public override IList<MessageSymbolInfo> GetFutureContracts(GetFutureContractsRequestParameters requestParameters)
        {
            return _underlyingVendor?.GetFutureContracts(requestParameters);
        }

        public override MessageSymbol GetNonFixedSymbol(GetSymbolRequestParameters requestParameters)
        {
            return _underlyingVendor?.GetNonFixedSymbol(requestParameters);
        }

        public override IList<MessageSymbolInfo> SearchSymbols(SearchSymbolsRequestParameters requestParameters)
        {
            return _underlyingVendor?.SearchSymbols(requestParameters);
        }

        public override IList<MessageSymbolInfo> GetStrikes(GetStrikesRequestParameters requestParameters)
        {
            return _underlyingVendor?.GetStrikes(requestParameters);
        }

        public override IList<MessageOptionSerie> GetOptionSeries(GetOptionSeriesRequestParameters requestParameters)
        {
            return _underlyingVendor?.GetOptionSeries(requestParameters);
        }

        /// <summary>
        /// Reports false until a vendor is chosen.
        /// </summary>
        public override bool AllowNonFixedList => _underlyingVendor?.AllowNonFixedList ?? false;
		
        public MessageSymbolInfo GetActiveFuturesContract(string root, CancellationToken token)
        {
            // Returns null unless the selected vendor can look up active contracts (IDxFeedGetActiveContract).
            return (_underlyingVendor as IDxFeedGetActiveContract)?.GetActiveFuturesContract(root, token);
        }
        /// <summary>
        /// History metadata and loading both come from whichever vendor Connect chose.
        /// </summary>
        public override HistoryMetadata GetHistoryMetadata(CancellationToken cancelationToken)
        {
            return _underlyingVendor?.GetHistoryMetadata(cancelationToken);
        }

        public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters)
        {
            return _underlyingVendor?.LoadHistory(requestParameters);
        }
        #region Volume Analysis

        public override VolumeAnalysisMetadata GetVolumeAnalysisMetadata()
        {
            return _underlyingVendor?.GetVolumeAnalysisMetadata();
            
        }

        public override VendorVolumeAnalysisByPeriodResponse LoadVolumeAnalysis(VolumeAnalysisByPeriodRequestParameters requestParameters)
        {
            // Forwarded as is; any fallback for a null response belongs to the chosen vendor, as
            // with the simulated vendor's fallback to its simulator.
            return _underlyingVendor?.LoadVolumeAnalysis(requestParameters);
        }

        #endregion VolumeAnalysis

        #region Quotes
        /// <summary>
        /// Quote subscriptions are silently dropped when no vendor has been chosen.
        /// </summary>
        public override void SubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            _underlyingVendor?.SubscribeSymbol(parameters);
        }

        public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
        {
           _underlyingVendor?.UnSubscribeSymbol(parameters);
        }

        #endregion

        #region Trade
        public override IList<MessageAccount> GetAccounts(CancellationToken token)
        {
            return _underlyingVendor?.GetAccounts(token);
        }

        /// <summary>
        /// Orders go to the simulator in demo mode and to the real vendor otherwise; the result is
        /// null before a vendor is chosen.
        /// </summary>
        public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters)
        {
            return _underlyingVendor?.PlaceOrder(parameters);
        }

        public override TradingOperationResult ModifyOrder(ModifyOrderRequestParameters parameters)
        {
            return _underlyingVendor?.ModifyOrder(parameters);
        }

        public override TradingOperationResult CancelOrder(CancelOrderRequestParameters parameters)
        {
            return _underlyingVendor?.CancelOrder(parameters);
        }

        public override PnL CalculatePnL(PnLRequestParameters parameters)
        {
            return _underlyingVendor?.CalculatePnL(parameters);

        }

        public override TradingOperationResult ClosePosition(ClosePositionRequestParameters parameters)
        {
            return _underlyingVendor?.ClosePosition(parameters);
        }

        public override IList<MessageOpenOrder> GetPendingOrders(CancellationToken token)
        {
            return _underlyingVendor?.GetPendingOrders(token);
        }

        public override IList<MessageOpenPosition> GetPositions(CancellationToken token)
        {
            return _underlyingVendor?.GetPositions(token);
        }

        /// <summary>
        /// Multi-orders follow the same routing as single orders.
        /// </summary>
        public override TradingOperationResult PlaceMultiOrder(PlaceMultiOrderOrderRequestParameters parameters)
        {
            return _underlyingVendor?.PlaceMultiOrder(parameters);
        }
        #endregion

        #region Other

        public override IList<MessageSymbolGroup> GetSymbolGroups(CancellationToken token)
        {
            return _underlyingVendor?.GetSymbolGroups(token);
        }

        public override void SendCustomRequest(RequestParameters parameters)
        {
            _underlyingVendor?.SendCustomRequest(parameters);
        }

        /// <summary>
        /// Forwards the platform's post-connect step, so the chosen vendor runs its own work once
        /// the connection is up.
        /// </summary>
        public override void OnConnected(CancellationToken token)
        {
            _underlyingVendor?.OnConnected(token);
        }

        public override IList<MessageReportType> GetReportsMetaData(CancellationToken token)
        {
            return _underlyingVendor?.GetReportsMetaData(token);
        }

        /// <summary>
        /// Report generation is handled entirely by the chosen vendor; null before one exists.
        /// </summary>
        public override Report GenerateReport(ReportRequestParameters reportRequestParameters)
        {
            return _underlyingVendor?.GenerateReport(reportRequestParameters);
        }

        #endregion

        #endregion

        
    }
}
