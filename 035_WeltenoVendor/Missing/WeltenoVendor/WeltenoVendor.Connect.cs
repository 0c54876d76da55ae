using System.Net.NetworkInformation;
using com.prideren.rapi;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using WeltenoVendor.RulesProviders;

namespace WeltenoVendor
{
    // The vendor's constructor and Connect (absent from the repository), written from the members they feed: the caches
    // the partial files read, the engine and callbacks Disconnect releases, the settings GetConnectionParameters offers
    // and the alerts Ping reads.
    public sealed partial class WeltenoVendor
    {
        /// <summary>
        /// Where the engine logs in: set, it stands in place of the server list's entry (the list comes from resources
        /// the repository lacks); tests point it at 127.0.0.1.
        /// </summary>
        internal static WeltenoConnectionConfig ConnectionConfigOverride;

        public WeltenoVendor()
        {
            this.level2AliasMap = new();
            this.bracketInfoCache = new();
            this.ordersCache = new();
            this.ocoGroupIdCache = new();
        }

        public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
        {
            if (!NetworkInterface.GetIsNetworkAvailable())
                return ConnectionResult.CreateFail(loc._("Network unavailable"));

            var settings = connectRequestParameters.ConnectionSettings;
            var user = settings.GetItemByPath("ConnectionGroup", LOGIN_PARAMETER_USER)?.Value as string;
            var password = (settings.GetItemByPath("ConnectionGroup", LOGIN_PARAMETER_PASSWORD)?.Value as PasswordHolder)?.Password;
            var serverName = (settings.GetItemByPath("ConnectionGroup", SETTINGITEM_SERVER_NAME)?.Value as SelectItem)?.Value as string;
            bool Flag(string name, bool byDefault) => settings.GetItemByPath("AdditionalParametersGroup", name)?.Value is bool b ? b : byDefault;

            if (string.IsNullOrEmpty(user) || string.IsNullOrEmpty(password))
                return ConnectionResult.CreateFail(loc._("Login or password is empty"));

            var config = ConnectionConfigOverride ?? (serverName == null ? null : rApiConfigStorage.GetConnectionParamsByServerName(serverName));
            if (config == null)
                return ConnectionResult.CreateFail(loc._("Unknown server"));

            var marketData = Flag(SETTINGITEM_CONNECT_TO_MARKET_DATA_SERVICE, true);
            var history = Flag(SETTINGITEM_CONNECT_TO_HISTORY_SERVICE, true);
            var aggregatedMarketData = Flag(SETTINGITEM_AGGREGATED_MARKET_DATA, false);
            this.loadDefaultSymbols = Flag(SETTINGITEM_LOAD_DEFAULT_SYMBOLS, true);
            this.displayExpiredFutureContracts = Flag(SETTINGITEM_DISPLAY_EXPIRED_FUTURE_CONTRACTS, false);
            this.displayNonActiveAccounts = Flag(SETTINGITEM_DISPLAY_NON_ACTIVE_ACCOUNTS, true);

            // A partner's servers take that partner's rules (and the account checks of GetAccounts); the book is built by
            // order only in MBO mode.
            var system = config.SystemName ?? string.Empty;
            this.rulesProvider = system.StartsWith(QUANETIX_IB_ID) ? new QuaneTixRulesProvider()
                : system.StartsWith(ZENVOMEX_IB_ID) ? new ZenvoMexRulesProvider()
                : system.StartsWith(MELLATO_ID) ? new MellaToRulesProvider()
                : system.StartsWith(PRITENIX_ID) ? new PriteNixRulesProvider()
                : system.StartsWith(RENRIRO_ID) ? new RenriRoRulesProvider()
                : system.StartsWith(TELVIFEN_ID) ? new TelviFenRulesProvider()
                : new GeneralWeltenoRulesProvider();
            this.rulesProvider.AggregatedLevel2 = !Flag(SETTINGITEM_ENABLE_MBO_MODE, false);

            this.debugLogger = new ConnectionLogger(VENDOR_NAME, connectRequestParameters.ConnectionId);
            this.cachedUserName = user;
            this.cachedIsLive = !system.Contains("Paper Trading") && !system.Contains("Test");

            this.oCallbacks = new WeltenoDataCallbacks();
            this.oCallbacks.AlertRecieved += OCallbacks_AlertRecieved;
            this.oCallbacks.UserProfileRecieved += OCallbacks_UserProfileRecieved;
            this.oCallbacks.ExchangeListRecieved += OCallbacks_ExchangeListRecieved;
            this.oCallbacks.InstrumentSearchRecieved += OCallbacks_InstrumentSearchRecieved;
            this.oCallbacks.RefDataRecieved += OCallbacks_RefDataRecieved;
            this.oCallbacks.OptionListRecieved += OCallbacks_OptionListRecieved;
            this.oCallbacks.InstrumentByUnderlyingRecieved += OCallbacks_InstrumentByUnderlyingRecieved;
            this.oCallbacks.BinaryContractListRecieved += OCallbacks_BinaryContractListRecieved;
            this.oCallbacks.BarRecieved += OCallbacks_BarRecieved;
            this.oCallbacks.BarReplayRecieved += OCallbacks_BarReplayRecieved;
            this.oCallbacks.TradePrintRecieved += OCallbacks_TradePrintRecieved;
            this.oCallbacks.TradeReplayRecieved += OCallbacks_TradeReplayRecieved;
            this.oCallbacks.BestBidAskQuoteRecieved += OCallbacks_BestBidAskQuoteRecieved;
            this.oCallbacks.BestAskQuoteRecieved += OCallbacks_BestAskQuoteRecieved;
            this.oCallbacks.BestBidQuoteRecieved += OCallbacks_BestBidQuoteRecieved;
            this.oCallbacks.OpenPriceRecieved += OCallbacks_OpenPriceRecieved;
            this.oCallbacks.HighPriceRecieved += OCallbacks_HighPriceRecieved;
            this.oCallbacks.LowPriceRecieved += OCallbacks_LowPriceRecieved;
            this.oCallbacks.ClosePriceRecieved += OCallbacks_ClosePriceRecieved;
            this.oCallbacks.SettlementPriceRecieved += OCallbacks_SettlementPriceRecieved;
            this.oCallbacks.OpenInterestRecieved += OCallbacks_OpenInterestRecieved;
            this.oCallbacks.TradeVolumeRecieved += OCallbacks_TradeVolumeRecieved;
            this.oCallbacks.LimitOrderBookRecieved += OCallbacks_LimitOrderBookRecieved;
            this.oCallbacks.AskQuoteRecieved += OCallbacks_AskQuoteRecieved;
            this.oCallbacks.BidQuoteRecieved += OCallbacks_BidQuoteRecieved;
            this.oCallbacks.DboRecieved += OCallbacks_DboRecieved;
            this.oCallbacks.DboBookRebuildRecieved += OCallbacks_DboBookRebuildRecieved;
            this.oCallbacks.AccountListRecieved += OCallbacks_AccountListRecieved;
            this.oCallbacks.AccountUpdateRecieved += OCallbacks_AccountUpdateRecieved;
            this.oCallbacks.TradeRouteListRecieved += OCallbacks_TradeRouteListRecieved;
            this.oCallbacks.OpenOrderReplayRecieved += OCallbacks_OpenOrderReplayRecieved;
            this.oCallbacks.OrderReplayRecieved += OCallbacks_OrderReplayRecieved;
            this.oCallbacks.LineUpdateRecieved += OCallbacks_LineUpdateRecieved;
            this.oCallbacks.FailureReportRecieved += OCallbacks_FailureReportRecieved;
            this.oCallbacks.FillReportRecieved += OCallbacks_FillReportRecieved;
            this.oCallbacks.RejectReportRecieved += OCallbacks_RejectReportRecieved;
            this.oCallbacks.PnlUpdateRecieved += OCallbacks_PnlUpdateRecieved;
            this.oCallbacks.PnlReplayRecieved += OCallbacks_PnlReplayRecieved;
            this.oCallbacks.ExecutionReplayRecieved += OCallbacks_ExecutionReplayRecieved;
            this.oCallbacks.PriceIncrUpdateRecieved += OCallbacks_PriceIncrUpdateRecieved;
            this.oCallbacks.BracketReplayRecieved += OCallbacks_BracketReplayRecieved;
            this.oCallbacks.BracketUpdateRecieved += OCallbacks_BracketUpdateRecieved;
            this.oCallbacks.AutoLiquidateRecieved += OCallbacks_AutoLiquidateRecieved;
            this.oCallbacks.ProductRmsListRecieved += OCallbacks_ProductRmsListRecieved;

            this.oEngine = new REngine(new REngineParams
            {
                AppName = VENDOR_NAME,
                AppVersion = typeof(WeltenoVendor).Assembly.GetName().Version?.ToString(),
                AdmCnnctPt = config.REngineParamsAdmCnnctPt,
                DmnSrvrAddr = config.REngineParamsDmnSrvrAddr,
                DomainName = config.REngineParamsDomainName,
                LicSrvrAddr = config.REngineParamsLicSrvrAddr,
                LocBrokAddr = config.REngineParamsLocBrokAddr,
                LoggerAddr = config.REngineParamsLoggerAddr,
                AdmCallbacks = new MyAdmCallbacks(),
            });

            // Each system logged in to answers with its own alerts: the login is done when every one has completed.
            var pending = new HashSet<ConnectionId> { ConnectionId.TradingSystem, ConnectionId.PnL };
            if (marketData)
                pending.Add(ConnectionId.MarketData);
            if (history)
                pending.Add(ConnectionId.History);
            DebugLog($"Login. User = {user}; Server = {system} {config.GatewayName}");
            this.oEngine.login(this.oCallbacks, user, password,
                marketData ? (aggregatedMarketData ? config.sMdCnnctPtAggregated : config.sMdCnnctPt) : null,
                config.sCnnctPt, config.sPnLCnnctPt, history ? config.sIhCnnctPt : null);

            var deadline = DateTime.UtcNow.AddSeconds(30);
            while (pending.Count > 0)
            {
                if (connectRequestParameters.CancellationToken.IsCancellationRequested || DateTime.UtcNow > deadline)
                    return this.FailConnect(loc._("Login timeout"));

                if (!this.alertInfoQueue.TryDequeue(out var alert))
                {
                    Thread.Sleep(10);
                    continue;
                }

                switch (alert.AlertType)
                {
                    case AlertType.LoginComplete:
                        pending.Remove(alert.ConnectionId);
                        break;
                    case AlertType.LoginFailed:
                    case AlertType.ConnectionBroken:
                    case AlertType.ConnectionClosed:
                    case AlertType.ForcedLogout:
                        return this.FailConnect($"{alert.ConnectionId}: {alert.Message ?? alert.AlertType.ToString()}");
                }
            }

            // Orders are routed by the routes of the accounts' FCMs (PlaceOrder).
            var routes = new ResponseWaiter<TradeRouteListInfo>(Interlocked.Increment(ref this.requestId));
            this.responcesCache[routes.RequestId] = routes;
            this.oEngine.listTradeRoutes(routes.RequestId);
            var loaded = routes.WaitForResponse(TimeSpan.FromSeconds(15), connectRequestParameters.CancellationToken);
            this.responcesCache.TryRemove(routes.RequestId, out _);
            if (!loaded)
                return this.FailConnect(loc._("Trade routes are not loaded"));
            this.tradeRouteListInfo = routes.Response;

            return ConnectionResult.CreateSuccess();
        }

        private ConnectionResult FailConnect(string message)
        {
            Core.Instance.Loggers.Log("Welteno connect: " + message, LoggingLevel.Error);
            this.Disconnect();
            return ConnectionResult.CreateFail(message);
        }
    }
}
