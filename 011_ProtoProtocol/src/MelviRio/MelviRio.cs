/*
 * Builds a multi-vendor connection that puts a feed data vendor and a feed trading vendor behind
 * one platform connection. GetVendorMetaData describes the connection settings and the default
 * connections, and Connect reads those settings back by the same group and item names. Connect
 * checks the input, logs in once, and passes the single login result to both vendors. It then
 * registers them before handing control to the base class. The fields set in Connect are read
 * later by GetAssets and by the login audit that OnConnected runs.
 */
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using 낗;
using AssemblyResolver = 낗.낗냩;
using AuthenticodeValidator = 낗.낗낔;
using Strings = a.k;
using UsersAudit;
using System;

namespace MelviRio
{
    public class MelviRio : MultiVendor
    {
        /// <summary>
        /// Neither constant is read here; Connect looks its settings up through the Strings
        /// accessors instead.
        /// </summary>
        private const string TRACE_LOGS_SETTING = "isTraceLogsEnabled";
        private const string FIX_STOCKS_NAMING_SETTING = "fixStocksNaming";

        /// <summary>
        /// Set in Connect, so it is null until a connection has been attempted and got past the
        /// login check.
        /// </summary>
        private FeedDataVendor dataVendor;
        /// <summary>
        /// Set in Connect; GetAssets dereferences it without a null check, so GetAssets needs a
        /// prior successful Connect.
        /// </summary>
        private FeedTradingVendor tradingVendor;

        private UsersAuditManager usersAuditManager;
        /// <summary>
        /// Set in Connect before the password check, so a connect attempt that fails later still
        /// replaces this value.
        /// </summary>
        private string userName;
        /// <summary>
        /// True only when the selected connection equals CONNECTION_REAL exactly;
        /// ReportLoginUserAudit reads it.
        /// </summary>
        private bool isRealConnection;

        public static VendorMetaData GetVendorMetaData()
        {
            // The two groups built below use the same group names that Connect later passes to
            // GetVisibleValueOrDefault, so renaming an item here means changing its lookup in
            // Connect too.
            return new VendorMetaData
            {
                VendorName = Strings.낰(),
                GetConnectionParameters = (() =>
                {
                    var demoItem = new SelectItem(Strings.냍(), Vendor.CONNECTION_DEMO);
                    var realItem = new SelectItem(Strings.냉(), Vendor.CONNECTION_REAL);

                    // Reuses the items of the group at this path from DxFeedVendor's own metadata
                    // and drops two of them by name; if that vendor returns no parameters or no
                    // such group, groupItems stays null and the two Add calls are skipped.
                    var groupItems = DxFeedVendor.DxFeedVendor.GetVendorMetaData().GetConnectionParameters()?
                        .GetItemsByPath(Strings.냂())?.Where(s => s.Name != Strings.냨() && s.Name != Strings.냺()).ToList();
                    // Adds two boolean settings that default to off, with sort values 1000 and
                    // 1010 so they are placed after the reused items; Connect reads them back by
                    // these same names.
                    groupItems?.Add(new SettingItemBoolean(Strings.낤(), false, 1000) { Text = loc._("The symbol does not exist or does not support Level 2, " + "please remove the (x) for the respective symbol to display data without doing any prechanges on your charting workspace.", null, Strings.냬()) });
                    groupItems?.Add(new SettingItemBoolean(Strings.냭(), false, 1010) { Text = loc._("Turn this feature ON to guarantee the use of the dxFeed data base naming convention for stocks with plain symbols.", null, Strings.냬()) });
                    return new List<SettingItem>
                            {
                                new SettingItemGroup(Strings.낣(), new List<SettingItem>
                                {
                                    new SettingItemRadioLocalized(Vendor.CONNECTION, realItem, new List<SelectItem>
                                        {
                                            demoItem,
                                            realItem,
                                        }),
                                    new SettingItemString(Vendor.LOGIN_PARAMETER_USER, string.Empty),
                                    new SettingItemPassword(Vendor.LOGIN_PARAMETER_PASSWORD, new PasswordHolder(Strings.냎(), true, Strings.냎())),
                                }),
                                new SettingItemGroup(Strings.냂(), groupItems),
                            };
                }),
                GetDefaultConnections = (() =>
                {
                    // Nine default connections, all created against this assembly and sharing the
                    // same vendor-name argument; only the first passes null as its fifth argument.
                    return new List<ConnectionInfo>()
                        {
                            Vendor.CreateDefaultConnectionInfo(typeof(MelviRio).Assembly, Strings.낰(), Strings.낰(), Strings.낳(), null, true),
                            Vendor.CreateDefaultConnectionInfo(typeof(MelviRio).Assembly, Strings.냈(), Strings.낰(), Strings.낛(), Strings.냈(), true),
                            Vendor.CreateDefaultConnectionInfo(typeof(MelviRio).Assembly, Strings.냫(), Strings.낰(), Strings.낳(), Strings.냫(), true),
                            Vendor.CreateDefaultConnectionInfo(typeof(MelviRio).Assembly, Strings.넀(), Strings.낰(), Strings.낳(), Strings.넀(), true),
                            Vendor.CreateDefaultConnectionInfo(typeof(MelviRio).Assembly, Strings.냹(), Strings.낰(), Strings.낳(), Strings.냹(), true),
                            Vendor.CreateDefaultConnectionInfo(typeof(MelviRio).Assembly, Strings.넉(), Strings.낰(), Strings.낳(), Strings.넉(), true),
                            Vendor.CreateDefaultConnectionInfo(typeof(MelviRio).Assembly, Strings.낥(), Strings.낰(), Strings.낳(), Strings.낥(), true),
                            Vendor.CreateDefaultConnectionInfo(typeof(MelviRio).Assembly, Strings.낼(), Strings.낰(), Strings.낳(), Strings.낼(), true),
                            Vendor.CreateDefaultConnectionInfo(typeof(MelviRio).Assembly, Strings.냥(), Strings.낰(), Strings.낳(), Strings.냥(), true),
                        };
                }),
            };
        }

        /// <summary>
        /// Global ids are the local ids unchanged, so no vendor key is mixed into them.
        /// </summary>
        protected override string CreateGlobalId(string vendorKey, string localId)
        {
            return localId;
        }

        /// <summary>
        /// Mirrors CreateGlobalId: because no prefix was added, the global symbol id is returned as
        /// the vendor key.
        /// </summary>
        protected override string GetSymbolVendorKey(string globalSymbolId)
        {
            return globalSymbolId;
        }

        /// <summary>
        /// Runs once, before the type is first used, passing the platform core assembly and this
        /// assembly to the two helpers.
        /// </summary>
        static MelviRio()
        {
            AssemblyResolver.낿(typeof(Core).Assembly.Location);
            AssemblyResolver.낿(typeof(MelviRio).Assembly.Location);
            AuthenticodeValidator.낿(typeof(Core).Assembly, typeof(MelviRio).Assembly);
        }

        /// <summary>
        /// Connect to vendor by specified in parameters connection configuration.
        /// </summary>
        /// <param name="connectRequestParameters">Connect parameters.</param>
        /// <returns>Connection result.</returns>
        public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
        {
            // Each check below returns a failure result before any login is tried, in the order
            // user, password, connection.
            var settings = connectRequestParameters.ConnectionSettings;

            var username = settings.GetVisibleValueOrDefault(string.Empty, Strings.낣(), Vendor.LOGIN_PARAMETER_USER);
            if (string.IsNullOrEmpty(username))
                return ConnectionResult.CreateFail(loc._(Strings.냯(), null, Strings.냬()), null);
            this.userName = username;

            var password = settings.GetVisibleValueOrDefault(string.Empty, Strings.낣(), Vendor.LOGIN_PARAMETER_PASSWORD);
            if (string.IsNullOrEmpty(password))
                return ConnectionResult.CreateFail(loc._(Strings.납(), null, Strings.냬()), null);

            var connection = settings.GetVisibleValueOrDefault(string.Empty, Strings.낣(), Vendor.CONNECTION);
            if (string.IsNullOrEmpty(connection))
                return ConnectionResult.CreateFail(loc._(Strings.낷(), null, Strings.냬()), null);

            // Any value other than CONNECTION_DEMO selects Live, while isRealConnection needs an
            // exact CONNECTION_REAL match; for an unexpected value the feed runs Live and
            // isRealConnection is false.
            var connectionType = connection == Vendor.CONNECTION_DEMO ? FeedConnectionType.Demo : FeedConnectionType.Live;
            this.isRealConnection = connection == Vendor.CONNECTION_REAL;

            // Both flags default to false when the setting is absent or hidden.
            var isTraceLogsEnabled = settings.GetVisibleValueOrDefault(false, Strings.냂(), Strings.낤());
            var fixStocksNaming = settings.GetVisibleValueOrDefault(false, Strings.냂(), Strings.냭());

            // The login is synchronous and uses the request's cancellation token; its result is
            // shared by the data vendor and the trading accessor below.
            FeedLoginResult loginResult = new FeedAuthManager().낿(username, password, connectionType, connectRequestParameters.CancellationToken);

            if (!loginResult.IsSuccess)
                return ConnectionResult.CreateFail(loginResult.Message, null);

            // Unlike the other lookups, this one uses a single path key.
            var environment = settings.GetVisibleValueOrDefault(Strings.낰(), Strings.너());

            // One data vendor object serves history, quotes, symbols and volume analysis.
            this.dataVendor = new FeedDataVendor(loginResult, connectionType);
            this.dataVendor.Key = Strings.난();
            this.RegisterHistoryVendor(this.dataVendor);
            this.RegisterQuoteVendor(this.dataVendor);
            this.RegisterSymbolVendor(this.dataVendor);
            this.RegisterVolumeAnalysisVendor(this.dataVendor);

            // The trading accessor gets the login result, the environment value and the trace-log
            // flag.
            var tradingAccessor = new FeedTradingAccessor(loginResult, environment, isTraceLogsEnabled);

            // The trading vendor is handed the data vendor, so it needs dataVendor to be created
            // first.
            this.tradingVendor = new FeedTradingVendor(tradingAccessor, this.dataVendor);
            // Passes the stock-naming setting to the trading vendor before it is registered.
            this.tradingVendor.낒넉냘 = fixStocksNaming;
            this.tradingVendor.Key = Strings.냣();
            this.RegisterTradingVendor(this.tradingVendor);

            // Both vendors are registered before the base class runs its own connect step.
            return base.Connect(connectRequestParameters);
        }

        public override void Disconnect()
        {
            base.Disconnect();
        }

        public override void OnConnected(CancellationToken token)
        {
            // The base step runs first; the audit report follows it and logs its own exceptions,
            // so it cannot make this method throw.
            base.OnConnected(token);

            this.ReportLoginUserAudit(token);
        }

        public override IList<MessageAsset> GetAssets(CancellationToken token)
        {
            // ToDictionary throws if the base list itself holds two assets with the same Id.
            Dictionary<string, MessageAsset> list = base.GetAssets(token).ToDictionary(s => s.Id, s => s);
            foreach (var item in tradingVendor.GetAssets(token))
            {
                // On a duplicate Id the base asset is kept and the trading vendor's copy is
                // dropped.
                if (!list.ContainsKey(item.Id))
                {
                    list.Add(item.Id, item);
                }
            }
            return list.Values.ToList();
        }

        public override IList<MessageRule> GetRules(CancellationToken token)
        {
            return base.GetRules(token);
        }

        public void ReportLoginUserAudit(CancellationToken cancellationToken)
        {
            // Every exception in the audit step is caught and logged, so a failing report leaves
            // the connection unaffected.
            try
            {
                string clientUrl = null;
                string pluginId = Strings.넎();
                string appName = Strings.냤();

                if (!string.IsNullOrEmpty(clientUrl))
                {
                    this.usersAuditManager = new UsersAuditManager(pluginId, Strings.냡(), appName);
                    this.usersAuditManager.SendUserInfo(this.userName, this.isRealConnection, clientUrl, cancellationToken);
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }
    }
}
