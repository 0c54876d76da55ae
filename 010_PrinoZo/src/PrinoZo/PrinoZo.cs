/*
 * Adapts the platform's Vendor interface by building the connection form and, on Connect, creating
 * an inner object chosen by the form's selector. Every later platform call is forwarded to that
 * object. The default and real choices use the Real server config and demo uses the Demo one; the
 * REST and WebSocket address settings can override either config's addresses. PushMessage is
 * handed to the inner object before its own Connect runs. Calls other than Connect and Disconnect
 * need a successful Connect first, because they use the inner object without a null check.
 */
using SoldeZa.API;
using PrinoZo.Extensions;
using System.Collections.Concurrent;
using System.Net.NetworkInformation;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;

namespace PrinoZo
{
    /// <summary>
    /// Provides integration with the SoldeZa cryptocurrency exchange platform.
    /// </summary>
    public class PrinoZo : Vendor
    {
        /** Name **/
        internal const string VENDOR_NAME = "SoldeZa";

        /** Parameters **/
        private const string INFO = "Info"; 
        internal const string DEMO = "Demo";
        private const string REAL = "Real";
        internal const string TWO_FACTOR = "2fa";
        internal const string TOKEN = "token";
        internal const string LEVERAGE = "leverage";
        internal const string USE_SAVED_TOKEN = "useSavedToken";
        internal const string STOP_LOSS = "SL";
        internal const string TAKE_PROFIT = "TP";
        /// <summary>
        /// Used both as the setting's name in the connection group and as the key Connect reads
        /// back, so the form and WithAddresses must use the same string.
        /// </summary>
        internal const string REST_URL = "REST URL";
        internal const string WS_URL = "WS URL";
        
        /// <summary>
        /// Set by Connect and set to null when the selector value is not recognised. Every
        /// forwarding method except Disconnect dereferences it directly, so those calls throw
        /// NullReferenceException before a successful Connect.
        /// </summary>
        private SoldeZaIntegration internalVendor;

        /// <summary>
        /// Runs once, before the type is first used, passing the locations and assemblies of the
        /// platform Core and of this vendor to routines on 넌.
        /// </summary>
        static PrinoZo()
        {
            넌.넌낕.낿(typeof(Core).Assembly.Location);
            넌.넌낕.낿(typeof(PrinoZo).Assembly.Location);
            넌.넌낲.낿(typeof(Core).Assembly, typeof(PrinoZo).Assembly);
        }

        /// <summary>
        /// GetConnectionParameters is a lambda, so the connection form is built fresh each time it
        /// is called rather than once.
        /// </summary>
        public static VendorMetaData GetVendorMetaData()
        {
            return new VendorMetaData
            {
                VendorName = a.u.냎(),
                GetDefaultConnections = () => new List<ConnectionInfo> {
                    CreateDefaultConnectionInfo(typeof(PrinoZo).Assembly, a.u.냎(),a.u.냎(), a.u.냄())
                },
                GetConnectionParameters = () =>
                {
                    // Each choice's second argument is the value Connect compares to pick the
                    // inner object. Default and real both end up on SoldeZaConfig.Real, and demo
                    // on SoldeZaConfig.Demo.
                    var defaultConnectionItem = new SelectItem(loc.key(a.u.냋()), a.u.냬());
                    var demoConnectionItem = new SelectItem(loc.key(a.u.낟()), a.u.납());
                    var realConnectionItem = new SelectItem(loc.key(a.u.냆()), a.u.낷());

                    // User name and password are enabled only for the demo and real choices, and
                    // the two items after them are shown only for real. The address strings stay
                    // visible for every choice.
                    return new List<SettingItem> {
                        new SettingItemGroup(a.u.냯(), new List<SettingItem>
                        {
                            new SettingItemSelectorLocalized(CONNECTION, defaultConnectionItem, new List<SelectItem>
                            {
                                defaultConnectionItem,
                                demoConnectionItem,
                                realConnectionItem,
                            }),
                            new SettingItemString(LOGIN_PARAMETER_USER, string.Empty)
                            {
                                Text = loc.key(a.u.냘()),
                                Relation = new SettingItemRelationEnability(CONNECTION,
                                    demoConnectionItem,
                                    realConnectionItem)
                            },
                            new SettingItemPassword(LOGIN_PARAMETER_PASSWORD, new PasswordHolder(a.u.낰(), true, a.u.낰()))
                            {
                                Text = loc.key(a.u.날()),
                                Relation = new SettingItemRelationEnability(CONNECTION,
                                    demoConnectionItem,
                                    realConnectionItem)
                            },
                            new SettingItemString(a.u.남(), null)
                            {
                                Text = loc.key(a.u.낺()),
                                Relation = new SettingItemRelationVisibility(CONNECTION,
                                    realConnectionItem)
                            },
                            new SettingItemBoolean(a.u.낚(), true)
                            {
                                Text = loc.key(a.u.냸()),
                                Relation = new SettingItemRelationVisibility(CONNECTION,
                                    realConnectionItem)
                            },
                            // The server's addresses: empty takes the chosen connection's own.
                            new SettingItemString(REST_URL, string.Empty),
                            new SettingItemString(WS_URL, string.Empty)
                        }),
                        new SettingItemGroup(a.u.낸(), new List<SettingItem>
                        {
                            new SettingItemInteger(a.u.낦(), 5)
                            {
                                // Defaults to 5 and accepts any whole number from 1 up to
                                // int.MaxValue, in steps of 1.
                                Text = loc._(a.u.낽(), null, a.u.냵()),
                                Minimum = 1,
                                Maximum = int.MaxValue,
                                Increment = 1
                            }
                        }),
                        new SettingItemPassword(a.u.냚(), new PasswordHolder(a.u.낰(), true, a.u.낰()))
                        {
                            // Stored with the connection settings but hidden, so it never appears
                            // on the form.
                            VisibilityMode = VisibilityMode.Hidden
                        }
                    };
                }
            };
        }

        public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
        {
            // Fails before any settings are read and before internalVendor is touched, so the
            // field keeps whatever an earlier Connect left.
            if (!NetworkInterface.GetIsNetworkAvailable())
            {
                return ConnectionResult.CreateFail(a.u.낣(), null);
            }

            // Read from the group named a.u.냯(), the same group the form places the selector in.
            var connectionType = connectRequestParameters.ConnectionSettings.GetValue<string>(a.u.냯(), CONNECTION);
            // The == operator compares strings ordinally and case-sensitively, so the value must
            // match a SelectItem value exactly.
            if (connectionType == a.u.냬())
            {
                // The default choice uses the Real config but builds a SoldeZaHistory rather than
                // the trading vendor.
                internalVendor = new SoldeZaHistory(WithAddresses(SoldeZaConfig.Real, connectRequestParameters));
            }
            else if (connectionType == a.u.납())
            {
                internalVendor = new 넌.SoldeZaTradingVendor(WithAddresses(SoldeZaConfig.Demo, connectRequestParameters));
            }
            else if (connectionType == a.u.낷())
            {
                internalVendor = new 넌.SoldeZaTradingVendor(WithAddresses(SoldeZaConfig.Real, connectRequestParameters));
            }
            else
            {
                // Any unmatched value leaves no inner object, and the check below fails the
                // connection with the a.u.냂() message.
                internalVendor = null;
            }

            if (internalVendor == null)
            {
                return ConnectionResult.CreateFail(a.u.냂(), null);
            }

            // PushMessage is passed through 낿 before the inner Connect is called, and the result
            // of that Connect is returned unchanged.
            internalVendor.낿(PushMessage);

            return internalVendor.Connect(connectRequestParameters);
        }

        /// <summary>The server's configuration, with the addresses the connection's settings give (where they give one).</summary>
        private static SoldeZaConfig WithAddresses(SoldeZaConfig config, ConnectRequestParameters connectRequestParameters)
        {
            var restUrl = connectRequestParameters.ConnectionSettings.GetValue<string>(a.u.냯(), REST_URL);
            var wsUrl = connectRequestParameters.ConnectionSettings.GetValue<string>(a.u.냯(), WS_URL);
            // Only a non-empty value overrides. For example, with REST URL empty and WS URL set,
            // only BaseWebSocketUrl changes and the config's REST address stays.
            if (!string.IsNullOrEmpty(restUrl))
                config.BaseRestUrl = restUrl;
            if (!string.IsNullOrEmpty(wsUrl))
                config.BaseWebSocketUrl = wsUrl;
            return config;
        }

        /// <summary>
        /// Static, so code without a vendor instance can still write to the platform's loggers
        /// through Core.Instance.
        /// </summary>
        internal static void Log(string message)
        {
            Core.Instance.Loggers.Log(message);
        }

        public override void Disconnect()
        {
            // The null-conditional call does nothing before any Connect or after an unmatched
            // connection choice.
            internalVendor?.Disconnect();
        }

        /// <summary>
        /// From here down, each override passes its arguments to internalVendor and returns the
        /// result, adding no checks or conversion of its own.
        /// </summary>
        public override void OnConnected(CancellationToken token)
        {
            internalVendor.OnConnected(token);
        }

        public override PingResult Ping()
        {
            return internalVendor.Ping();
        }

        public override IList<MessageSymbol> GetSymbols(CancellationToken token)
        {
            return internalVendor.GetSymbols(token);
        }

        public override MessageSymbolTypes GetSymbolTypes(CancellationToken token)
        {
            return internalVendor.GetSymbolTypes(token);
        }

        public override IList<MessageAsset> GetAssets(CancellationToken token)
        {
            return internalVendor.GetAssets(token);
        }

        public override IList<MessageExchange> GetExchanges(CancellationToken token)
        {
            return internalVendor.GetExchanges(token);
        }

        public override void SubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            internalVendor.SubscribeSymbol(parameters);
        }

        public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            internalVendor.UnSubscribeSymbol(parameters);
        }

        public override HistoryMetadata GetHistoryMetadata(CancellationToken cancellation)
        {
            return internalVendor.GetHistoryMetadata(cancellation);
        }

        public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters)
        {
            return internalVendor.LoadHistory(requestParameters);
        }

        public override IList<MessageAccount> GetAccounts(CancellationToken token)
        {
            return internalVendor.GetAccounts(token);
        }

        public override IList<MessageCryptoAssetBalances> GetCryptoAssetBalances(CancellationToken token)
        {
            return internalVendor.GetCryptoAssetBalances(token);
        }

        public override IList<MessageRule> GetRules(CancellationToken token)
        {
            return internalVendor.GetRules(token);
        }

        public override IList<OrderType> GetAllowedOrderTypes(CancellationToken token)
        {
            return internalVendor.GetAllowedOrderTypes(token);
        }

        public override IList<MessageOpenOrder> GetPendingOrders(CancellationToken token)
        {
            return internalVendor.GetPendingOrders(token);
        }

        public override IList<MessageOpenPosition> GetPositions(CancellationToken token)
        {
            return internalVendor.GetPositions(token);
        }

        public override PnL CalculatePnL(PnLRequestParameters parameters)
        {
            return internalVendor.CalculatePnL(parameters);
        }

        public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters)
        {
            return internalVendor.PlaceOrder(parameters);
        }

        public override TradingOperationResult ModifyOrder(ModifyOrderRequestParameters parameters)
        {
            return internalVendor.ModifyOrder(parameters);
        }

        public override TradingOperationResult CancelOrder(CancelOrderRequestParameters parameters)
        {
            return internalVendor.CancelOrder(parameters);
        }

        public override TradingOperationResult ClosePosition(ClosePositionRequestParameters parameters)
        {
            return internalVendor.ClosePosition(parameters);
        }

        public override IList<MessageReportType> GetReportsMetaData(CancellationToken token)
        {
            return internalVendor.GetReportsMetaData(token);
        }

        public override Report GenerateReport(ReportRequestParameters reportRequestParameters)
        {
            return internalVendor.GenerateReport(reportRequestParameters);
        }
    }
}
