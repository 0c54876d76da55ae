/*
 * Adapts the trading platform's vendor interface to a native client: it describes the vendor's
 * settings form, turns the user's choices into a client, and hands almost every request to a
 * wrapped vendor. GetVendorMetaData defines the default connection and the setting items. Connect
 * reads those same items back by group and name, rejects missing input, then builds
 * NativeClient.Client and NativeClient.TraderVendor and returns that vendor's own connect result.
 * Almost every other override forwards to nativeVendor, so they rely on a prior Connect that got
 * past validation. Connect also records licenseKey and isMember for ReportLoginUserAudit, and
 * Disconnect detaches the message handler that Connect attached.
 */
using BellaVio;
using System;
using System.Collections.Generic;
using System.Net.NetworkInformation;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;

namespace BellaVio
{
    /// <summary>
    /// Holds no trading logic of its own; its state is the wrapped vendor plus the two values kept
    /// from the last Connect for the audit report.
    /// </summary>
    public sealed class BellaVio : Vendor
    {
        // Variables
        Vendor nativeVendor;
        /// <summary>
        /// Set to the access key during Connect, before the password is checked, so it survives a
        /// failed password check; null until Connect reaches that point.
        /// </summary>
        private string licenseKey;
        /// <summary>
        /// Stays false until a Connect passes every credential check; then it is true only when the
        /// selected connection is not the demo item.
        /// </summary>
        private bool isMember = false;
        /// <summary>
        /// Replaced with a new instance on every ReportLoginUserAudit call.
        /// </summary>
        private UsersAudit.UsersAuditManager usersAuditManager;
        /// <summary>
        /// Runs once, before the type is first used, and passes both the platform core assembly and
        /// this assembly, first by file location and then as assemblies.
        /// </summary>
        static BellaVio()
        {
            AuthenticodeExaminer.CodeSign.ForceLoadFile(typeof(TradingPlatform.BusinessLayer.Core).Assembly.Location);
            AuthenticodeExaminer.CodeSign.ForceLoadFile(typeof(BellaVio).Assembly.Location);
            AuthenticodeExaminer.CodeSignRegistry.RegisterAssemblies(typeof(TradingPlatform.BusinessLayer.Core).Assembly, typeof(BellaVio).Assembly);
        }

        /// <summary>
        /// Represents a vendor module within the interoperability layer, holding all the necessary information
        /// about the vendor's characteristics and initialization parameters.
        /// </summary>
        public static VendorMetaData GetVendorMetaData()
        {
            // GetDefaultConnections is a lambda, so each call builds a fresh list holding one
            // trading-capable connection whose initial state is Connected.
            return new VendorMetaData
            {
                VendorName = Vendor_cs.vendorName,
                GetDefaultConnections = () => new List<ConnectionInfo>
                {
                    CreateDefaultConnectionInfo(
                        typeof(BellaVio).Assembly,
                        resource: Vendor_cs.defaultResource,
                        providerName: Vendor_cs.vendorName,
                        connectionKey: Vendor_cs.vendorKey,
                        resourceCommon: Vendor_cs.defaultResource,
                        hasTradingSupport: true,
                        initialState: ConnectionState.Connected
                    )
                },
                GetConnectionParameters = () =>
                {
                    // The same demo instance is both the radio's current value and a list entry,
                    // so the form opens with demo selected.
                    var demo = new SelectItem(Vendor.CONNECTION_DEMO, Vendor.CONNECTION_DEMO);
                    var real = new SelectItem(Vendor.CONNECTION_REAL, Vendor.CONNECTION_REAL);

                    // The group and item names used here are the paths Connect passes to
                    // GetItemByPath and GetVisibleValueOrDefault; renaming one side without the
                    // other makes Connect fail its checks or fall back to defaults.
                    return new List<SettingItem>
                    {
                        new SettingItemGroup(Vendor_cs.groupConnection, new List<SettingItem>
                        {
                        // Option menu
                        new SettingItemRadioLocalized(Vendor.CONNECTION, demo, new List<SelectItem>
                        {
                            demo,
                            real,
                        }),
                        new SettingItemString(Vendor_cs.userName, string.Empty)
                        {
                            Text = loc.key("Access Key")
                        },
                        new SettingItemPassword(Vendor_cs.password, new PasswordHolder(Vendor_cs.passwordDefault))
                        {
                            Text = loc.key(Vendor_cs.password)
                        },
                        }),

                        new SettingItemGroup(Vendor_cs.groupMaxUpdates, new List<SettingItem>
                        {
                            new SettingItemBooleanSwitcher(Vendor_cs.maxUpdatesSwitch, false)
                            {
                                // The integer item below is enabled only while this switch is
                                // true, through its SettingItemRelationEnability; its default is
                                // 3.
                                Text = loc._(Vendor_cs.maxUpdatesText)
                            },
                            new SettingItemInteger(Vendor_cs.maxUpdates, 3)
                            {
                                Text = loc._(Vendor_cs.maxUpdatesPerSecond),
                                Relation = new SettingItemRelationEnability(Vendor_cs.maxUpdatesSwitch, new object[] { true })
                            }
                        }),
                    };
                }
            };
        }

        /// <summary>
        /// Validates user credentials provided.
        /// </summary>
        public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
        {

            #region Verify credentials
            // Fails before any settings are read when the system reports no available network.
            if (!NetworkInterface.GetIsNetworkAvailable())
            {
                // Each failure returns CreateFail with a localized message and never builds a
                // client, so nativeVendor keeps whatever value it had before.
                var err = loc._(Vendor_cs.cantConnect);
                return ConnectionResult.CreateFail(err, null);
            }

            // All later lookups read from this one settings collection supplied with the request.
            var settingItems = connectRequestParameters.ConnectionSettings;

            // Check demo/real settings
            var connection = settingItems.GetItemByPath(Vendor_cs.groupConnection, CONNECTION)?.Value as SelectItem;
            // The `as SelectItem` gives null both when the item is missing and when its value is
            // another type; both cases fail here.
            if (connection == null)
            {
                var err = loc._(Vendor_cs.accountErr);
                return ConnectionResult.CreateFail(err, null);
            }

            // Check login
            string login = string.Empty;
            var userNameItem = settingItems.GetItemByPath(Vendor_cs.groupConnection, Vendor_cs.userName);
            // A missing item or null value leaves login empty, which the next check rejects.
            if (userNameItem is not null && userNameItem.Value is not null)
                login = userNameItem.Value.ToString();

            // Whitespace-only input is not empty, so it passes this check.
            if (string.IsNullOrEmpty(login))
            {
                var err = loc._(Vendor_cs.loginErr);
                return ConnectionResult.CreateFail(err, null);
            };
            // Stored before the password check, so a later failure still leaves the new key in
            // place for the audit report.
            licenseKey = login;

            // Check password
            string password = string.Empty;
            var passwordItem = settingItems.GetItemByPath(Vendor_cs.groupConnection, Vendor_cs.password);
            if (passwordItem is not null && passwordItem.Value is not null)
                password = ((PasswordHolder)passwordItem.Value)?.Password?.ToString();

            // Only a non-empty password continues to account set-up.
            if (string.IsNullOrEmpty(password))
            {
                var err = loc._(Vendor_cs.passwordErr);
                return ConnectionResult.CreateFail(err, null);
            }
            #endregion

            // ### Account Set-up ###
            bool isDemo = (string)connection.Value == Vendor.CONNECTION_DEMO;
            // Picks one of two account-name constants by the selected connection; this value goes
            // to the client as its user name, while login is sent separately.
            string username = isDemo ? Vendor_cs.demoAccount : Vendor_cs.realAccount;
            // Always the opposite of isDemo: choosing real gives isDemo false and isMember true.
            isMember = ((string)connection.Value != Vendor.CONNECTION_DEMO);

            // max updates per second for each subscribed update
            int? maxUpdatesPerSecond = null;
            // When the switch is off or not visible the default false applies, and
            // maxUpdatesPerSecond stays null when handed to the client; when it is on, the entered
            // number, such as 3, is read.
            if (settingItems.GetVisibleValueOrDefault(false, Vendor_cs.groupMaxUpdates, Vendor_cs.maxUpdatesSwitch)) // user defined custom updates/s, otherwise null
                maxUpdatesPerSecond = settingItems.GetVisibleValueOrDefault<int?>(null, Vendor_cs.groupMaxUpdates, Vendor_cs.maxUpdates);

            // Initialize your native Client
            var client = new NativeClient.Client(new NativeClient.ClientSettings(
                login,
                password,
                Vendor_cs.staticIp,
                Vendor_cs.staticEndpoint,
                username,
                accountPort: 443,
                securedConnection: true)
            {
                MaxUpdatesPerSecond = maxUpdatesPerSecond,
                IsDemo = isDemo
            });

            // For trading pass setting itemss to native Client as well
            nativeVendor = new NativeClient.TraderVendor(client);
            // Re-raises the wrapped vendor's messages through PushVendorMessage; Disconnect
            // removes this handler.
            nativeVendor.NewMessage += PushVendorMessage;

            // Perform the login call and return its result
            var connectResult = nativeVendor?.Connect(connectRequestParameters);

            // Returned unchanged; if the wrapped vendor fails to connect, nativeVendor and its
            // handler stay assigned until Disconnect.
            return connectResult;
        }

        /// <summary>
        /// Called after BellaVio is created and connected to the trading platform.
        /// </summary>
        /// <remarks>
        /// Useful for executing requests that are needed at initialization.
        /// </remarks>
        /// <param name="token">Cancellation token.</param>
        public override void OnConnected(CancellationToken token)
        {
            // Does nothing when nativeVendor was never created.
            nativeVendor?.OnConnected(token);
        }

        /// <summary>
        /// Called when trader is disconnected from trading interface.
        /// </summary>
        public override void Disconnect()
        {
            // nativeVendor is null when no Connect got past validation; then only the base
            // disconnect runs.
            if (nativeVendor is not null)
            {
                nativeVendor.Disconnect();
                // The handler is removed after the wrapped Disconnect, so messages raised during
                // that call are still forwarded.
                nativeVendor.NewMessage -= PushVendorMessage;
            }
            // Runs whether or not a wrapped vendor exists.
            base.Disconnect();
        }

        /// <summary>
        /// Returns the latency and status of a remote trading server connection.
        /// </summary>
        /// <returns>Returns client-server or client-host latency and remote trader connection state. In case of remote trader disconnection it returns null.</returns>
        public override PingResult Ping()
        {
            // Gives null when no wrapped vendor exists.
            return nativeVendor?.Ping();
        }

        /// <summary>
        /// Sends messages to the client's subscribers.
        /// </summary>
        private void PushVendorMessage(object sender, VendorEventArgs e)
        {
            // Forwards only the message, dropping the sender.
            PushMessage(e.Message);
        }

        /// <summary>
        /// Returns available endpoint rules.
        /// </summary>
        public override IList<MessageRule> GetRules(CancellationToken token)
        {
            // Called without a null check, so this requires nativeVendor to have been created by
            // Connect.
            return nativeVendor.GetRules(token);
        }

        /// <summary>
        /// Requests a list of account information for an authenticated user and request.
        /// </summary>
        public override IList<MessageAccount> GetAccounts(CancellationToken token)
        {
            // Same requirement as GetRules: nativeVendor must already exist.
            return nativeVendor.GetAccounts(token);
        }

        /// <summary>
        /// Requests a list of crypto asset balances for an authenticated user and request.
        /// </summary>
        public override IList<MessageCryptoAssetBalances> GetCryptoAssetBalances(CancellationToken token)
        {
            // Also called without a null check.
            return nativeVendor.GetCryptoAssetBalances(token);
        }
        /// <summary>
        /// Like the other ?. forwards below, gives null when no wrapped vendor exists.
        /// </summary>
        public override IList<MessageAsset> GetAssets(CancellationToken token)
        {
            return nativeVendor?.GetAssets(token);
        }

        /// <summary>
        /// Requests information about the available symbols types those are provided by the trading system.
        /// </summary>
        /// <returns>Returns list of the symbol types.</returns>
        public override MessageSymbolTypes GetSymbolTypes(CancellationToken token)
        {
            // Gives null before Connect creates the wrapped vendor.
            return nativeVendor?.GetSymbolTypes(token);
        }
        /// <summary>
        /// Forwarded unchanged.
        /// </summary>
        public override IList<MessageExchange> GetExchanges(CancellationToken token)
        {
            return nativeVendor?.GetExchanges(token);
        }
        /// <summary>
        /// Forwarded unchanged.
        /// </summary>
        public override IList<MessageSymbol> GetSymbols(CancellationToken token)
        {
            return nativeVendor?.GetSymbols(token);
        }
        /// <summary>
        /// A constant true; GetNonFixedSymbol and SearchSymbols, which go with it, are both
        /// forwarded below.
        /// </summary>
        public override bool AllowNonFixedList => true;
        /// <summary>
        /// Forwarded unchanged; null without a wrapped vendor.
        /// </summary>
        public override IList<MessageSymbolInfo> GetFutureContracts(GetFutureContractsRequestParameters requestParameters)
        {
            return nativeVendor?.GetFutureContracts(requestParameters);
        }
        /// <summary>
        /// Forwarded unchanged.
        /// </summary>
        public override MessageSymbol GetNonFixedSymbol(GetSymbolRequestParameters requestParameters)
        {
            return nativeVendor?.GetNonFixedSymbol(requestParameters);
        }
        /// <summary>
        /// Forwarded unchanged.
        /// </summary>
        public override IList<MessageSymbolInfo> SearchSymbols(SearchSymbolsRequestParameters requestParameters)
        {
            return nativeVendor?.SearchSymbols(requestParameters);
        }
        /// <summary>
        /// Forwarded unchanged.
        /// </summary>
        public override IList<MessageSymbolInfo> GetStrikes(GetStrikesRequestParameters requestParameters)
        {
            return nativeVendor?.GetStrikes(requestParameters);
        }
        /// <summary>
        /// Forwarded unchanged.
        /// </summary>
        public override IList<MessageOptionSerie> GetOptionSeries(GetOptionSeriesRequestParameters requestParameters)
        {
            return nativeVendor?.GetOptionSeries(requestParameters);
        }

        /// <summary>
        /// Requests allowed order types for product.
        /// </summary>
        public override IList<OrderType> GetAllowedOrderTypes(CancellationToken token)
        {
            // Gives null before Connect creates the wrapped vendor.
            return nativeVendor?.GetAllowedOrderTypes(token);
        }
        /// <summary>
        /// Pending orders and positions come straight from the wrapped vendor.
        /// </summary>
        public override IList<MessageOpenOrder> GetPendingOrders(CancellationToken token)
        {
            return nativeVendor?.GetPendingOrders(token);
        }
        /// <summary>
        /// Forwarded unchanged.
        /// </summary>
        public override IList<MessageOpenPosition> GetPositions(CancellationToken token)
        {
            return nativeVendor?.GetPositions(token);
        }
        /// <summary>
        /// Forwarded unchanged.
        /// </summary>
        public override PnL CalculatePnL(PnLRequestParameters parameters)
        {
            return nativeVendor?.CalculatePnL(parameters);
        }
        /// <summary>
        /// Each order operation returns the wrapped vendor's result, or null when none exists.
        /// </summary>
        public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters)
        {
            return nativeVendor?.PlaceOrder(parameters);
        }
        /// <summary>
        /// Forwarded unchanged.
        /// </summary>
        public override TradingOperationResult PlaceMultiOrder(PlaceMultiOrderOrderRequestParameters parameters)
        {
            return nativeVendor?.PlaceMultiOrder(parameters);
        }
        /// <summary>
        /// Forwarded unchanged.
        /// </summary>
        public override TradingOperationResult ModifyOrder(ModifyOrderRequestParameters parameters)
        {
            return nativeVendor?.ModifyOrder(parameters);
        }
        /// <summary>
        /// Forwarded unchanged.
        /// </summary>
        public override TradingOperationResult CancelOrder(CancelOrderRequestParameters parameters)
        {
            return nativeVendor?.CancelOrder(parameters);
        }
        /// <summary>
        /// Forwarded unchanged.
        /// </summary>
        public override TradingOperationResult ClosePosition(ClosePositionRequestParameters parameters)
        {
            return nativeVendor?.ClosePosition(parameters);
        }
        /// <summary>
        /// Without a wrapped vendor the call has no effect.
        /// </summary>
        public override void SubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            nativeVendor?.SubscribeSymbol(parameters);
        }
        /// <summary>
        /// Same as SubscribeSymbol: no effect without a wrapped vendor.
        /// </summary>
        public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            nativeVendor?.UnSubscribeSymbol(parameters);
        }
        /// <summary>
        /// Forwarded unchanged.
        /// </summary>
        public override HistoryMetadata GetHistoryMetadata(CancellationToken cancelationToken)
        {
            return nativeVendor?.GetHistoryMetadata(cancelationToken);
        }
        /// <summary>
        /// Load historical data file for symbol
        /// </summary>
        /// <param name="requestParameters"></param>
        /// <returns></returns>
        public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters)
        {
            // Returns the wrapped vendor's history items, or null when none exists.
            return nativeVendor?.LoadHistory(requestParameters);
        }
        /// <summary>
        /// Forwarded unchanged.
        /// </summary>
        public override IList<MessageReportType> GetReportsMetaData(CancellationToken token)
        {
            return nativeVendor?.GetReportsMetaData(token);
        }
        /// <summary>
        /// This function is called to generate specific report by its type. If we do not have some report - return null.
        /// </summary>
        /// <param name="reportRequestParameters"></param>
        /// <returns></returns>
        public override Report GenerateReport(ReportRequestParameters reportRequestParameters)
        {
            // The wrapped vendor's null for an unknown report type passes straight through.
            return nativeVendor?.GenerateReport(reportRequestParameters);
        }
        /// <summary>
        /// Forwarded unchanged.
        /// </summary>
        public override TradesHistoryMetadata GetTradesMetadata()
        {
            return nativeVendor?.GetTradesMetadata();
        }
        /// <summary>
        /// Forwarded unchanged.
        /// </summary>
        public override IList<MessageTrade> GetTrades(TradesHistoryRequestParameters parameters)
        {
            return nativeVendor?.GetTrades(parameters);
        }
        /// <summary>
        /// Forwarded unchanged.
        /// </summary>
        public override IList<MessageOrderHistory> GetOrdersHistory(OrdersHistoryRequestParameters parameters)
        {
            return nativeVendor?.GetOrdersHistory(parameters);
        }

        #region Audit Log Tracker
        /// <summary>
        /// Reports the user's login to the audit service.
        /// </summary>
        /// <param name="cancellationToken"></param>
        public void ReportLoginUserAudit(CancellationToken cancellationToken)
        {
            // Any exception from building the manager or sending is logged through the platform
            // logger and not rethrown, so the caller never sees an audit failure.
            try
            {
                // Both values come from constants, not from the connection settings.
                string launchUrl = Vendor_cs.auditScriptUrl;
                string origin = Vendor_cs.auditOrigin;

                // Built fresh on each call, replacing the previous manager.
                usersAuditManager = new UsersAudit.UsersAuditManager(launchUrl, Vendor_cs.vendorName, origin);
                // Sends the values kept by the last Connect; called before any Connect, licenseKey
                // is null and isMember false.
                usersAuditManager.SendUserInfo(licenseKey, isMember, Vendor_cs.versionValratecTag, cancellationToken);
            }
            catch (Exception exception)
            {
                // Logged through the platform core's shared logger instance.
                Core.Instance.Loggers.Log(exception);
            }
        }
        #endregion
    }
}
