/*
 * Adapts the O2G session API from the fxcore2 library to the platform's Vendor model. Connect logs
 * in and keeps the login rules and session settings, and the Get* methods then read the account,
 * offer, order, trade and closed-trade tables, either from the tables loaded at login or through
 * refresh requests. Each sent request is matched to its reply through pendingRequests: the calling
 * thread blocks on a TaskCompletionSource keyed by request ID until OnRequestCompleted or
 * OnRequestFailed resolves it. GetAccounts must fill the accounts cache before GetSymbols fills
 * offers, because later calls look symbols and accounts up there. OnTablesUpdates turns live table
 * rows into quote, DOM, account, order, position and deal-ticket messages.
 */
namespace FXCMVendor
{
    using System;
    using System.Collections.Concurrent;
    using System.Collections.Generic;
    using System.Linq;
    using System.Net.NetworkInformation;
    using System.Threading;
    using System.Threading.Tasks;
    using fxcore2;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Integration;
    using TradingPlatform.BusinessLayer.Utils;
    using Level2Quote = TradingPlatform.BusinessLayer.Level2Quote;
    using 냎;

    public sealed class FXCMVendor : Vendor
    {
        private const string CATEGORY_ACCOUNT_GENERAL = "#10.General";
        private const string CATEGORY_TRADING_INFO = "#20.Trading info";
        private const string CATEGORY_MARGIN = "#30.Margin";
        private const string GROUP_GENERAL = "#10.General";
        private const string GROUP_MARGIN = "#20.Margin";
        private const string GROUP_ACCOUNT_ACTIVITY = "#30.Account activity";
        private const string GROUP_INFO = "#80.Info";
        /// <summary>
        /// Used both as the vendor name and as the name pair of the default connection built in
        /// GetVendorMetaData.
        /// </summary>
        private const string WINDOWS_CORE_ID = "FXCM";
        /// <summary>
        /// Session argument of the default connection; it is also passed to loc.key in the static
        /// constructor.
        /// </summary>
        private const string DEFAULT_SESSION = "DEFAULT_SESSION";
        /// <summary>
        /// Host for both the login URL built in Connect and the ICMP echo sent by Ping.
        /// </summary>
        private const string HOST_ADDRESS = "www.fxcorporate.com";
        /// <summary>
        /// Created in Connect and disposed and nulled in Disconnect; methods other than Disconnect
        /// call it directly, so they are meant to run only between a successful Connect and
        /// Disconnect.
        /// </summary>
        private O2GSession session;
        /// <summary>
        /// Taken from the session after login; it says whether a table was already loaded at login
        /// and supplies the trading settings provider used for every base unit size.
        /// </summary>
        private O2GLoginRules loginRules;
        /// <summary>
        /// Created from the session at the end of Connect and read for ASSET_ID, ASSET_DIGITS, the
        /// download steps and the per-timeframe row counts.
        /// </summary>
        private 냎.SessionSettings settings;
        /// <summary>
        /// Created at the end of Connect and used only by Ping.
        /// </summary>
        private Ping ping;
        /// <summary>
        /// Account rows keyed by AccountID, filled by GetAccounts and replaced by account table
        /// updates; symbol, order, position and PnL code looks accounts up here.
        /// </summary>
        private readonly ConcurrentDictionary<string, O2GAccountRow> accounts;
        /// <summary>
        /// Offer rows keyed by OfferID, which is also the symbol ID handed to the platform, so
        /// every symbol lookup goes through this map. GetSymbols is the only place that writes to
        /// it.
        /// </summary>
        private readonly ConcurrentDictionary<string, O2GOfferRow> offers;
        /// <summary>
        /// Open trade rows keyed by TradeID, the platform position ID; CalculatePnL reads
        /// commissions from here.
        /// </summary>
        private readonly ConcurrentDictionary<string, O2GTradeRow> trades;
        /// <summary>
        /// Symbol IDs with a Quote subscription; OnTablesUpdates pushes Quote and DayBar messages
        /// only for these.
        /// </summary>
        private readonly HashSet<string> quoteSubscriptions;
        /// <summary>
        /// Symbol IDs with a Level2 subscription; OnTablesUpdates pushes a DOMQuote only for these.
        /// </summary>
        private readonly HashSet<string> domSubscriptions;
        /// <summary>
        /// Created by Connect before login and awaited there. OnSessionStatusChanged completes it
        /// on Connected, and OnLoginFailed faults it.
        /// </summary>
        private TaskCompletionSource loginCompletion;
        /// <summary>
        /// Maps request IDs to the waiters of blocked callers. Each entry is added before
        /// sendRequest so that a reply arriving at once still finds it, and replies whose IDs are
        /// not in the map are ignored.
        /// </summary>
        private readonly ConcurrentDictionary<string, TaskCompletionSource<O2GResponse>> pendingRequests;
        /// <summary>
        /// Describes the vendor to the platform: one default connection built from this assembly,
        /// plus the login parameter group from CreateConnectionParameters. Both are produced lazily
        /// through delegates, so nothing is built until the platform asks.
        /// </summary>
        public static VendorMetaData GetVendorMetaData()
        {
            return new VendorMetaData()
            {
                VendorName = WINDOWS_CORE_ID,
                GetDefaultConnections = () => new List<ConnectionInfo>
                {
                    CreateDefaultConnectionInfo(typeof(FXCMVendor).Assembly, WINDOWS_CORE_ID, WINDOWS_CORE_ID, DEFAULT_SESSION),
                },
                GetConnectionParameters = () => CreateConnectionParameters(),
            };
        }

        /// <summary>
        /// A static constructor runs once, before the first instance is created or any static
        /// member such as GetVendorMetaData is used, so these setup and loc.key calls always come
        /// first.
        /// </summary>
        static FXCMVendor()
        {
            냎.냎냍.낿(typeof(Core).Assembly.Location);
            냎.냎냍.낿(typeof(FXCMVendor).Assembly.Location);
            냎.냎넋.낿(typeof(Core).Assembly, typeof(FXCMVendor).Assembly);
            loc.key("#10.General");
            loc.key("#20.Trading info");
            loc.key("#30.Margin");
            loc.key("#80.Info");
            loc.key(DEFAULT_SESSION);
        }

        /// <summary>
        /// Only the collections are created here; session, loginRules, settings and ping stay null
        /// until Connect succeeds.
        /// </summary>
        public FXCMVendor() : base()
        {
            accounts = new ConcurrentDictionary<string, O2GAccountRow>();
            offers = new ConcurrentDictionary<string, O2GOfferRow>();
            trades = new ConcurrentDictionary<string, O2GTradeRow>();
            quoteSubscriptions = new HashSet<string>();
            domSubscriptions = new HashSet<string>();
            pendingRequests = new ConcurrentDictionary<string, TaskCompletionSource<O2GResponse>>();
        }

        /// <summary>
        /// Validates the login settings, creates a session, attaches every event handler and blocks
        /// until login succeeds, fails or is cancelled. Any failure is returned as a failed
        /// ConnectionResult, except cancellation before the session exists, which throws.
        /// </summary>
        public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
        {
            CheckLicenceMultiAssetVendor();
            // Checked before any setting is read, so an offline machine fails at once with a
            // localized message and no session is created.
            var network = NetworkInterface.GetIsNetworkAvailable();
            if(!network)
                return ConnectionResult.CreateFail(loc._(("No internet connection."), null, "Connect"), null);
            var token = connectRequestParameters.CancellationToken;
            // Cancellation at this point throws OperationCanceledException rather than returning a
            // failed result.
            token.ThrowIfCancellationRequested();
            var login = string.Empty;
            // A missing setting item leaves login empty, and the next check turns that into a
            // failure.
            var settingItem = connectRequestParameters.ConnectionSettings.GetItemByPath(Vendor.LOGIN_PARAMETERS, Vendor.LOGIN_PARAMETER_USER);
            if (settingItem != null)
            {
                login = settingItem.Value as string;
            }
            if (string.IsNullOrEmpty(login))
            {
                return ConnectionResult.CreateFail(loc._(("Login is not specified."), null, "Connect"));
            }
            var password = string.Empty;
            settingItem = connectRequestParameters.ConnectionSettings.GetItemByPath(Vendor.LOGIN_PARAMETERS, Vendor.LOGIN_PARAMETER_PASSWORD);
            if (settingItem != null)
            {
                // The password item holds a PasswordHolder, so the cast unwraps it; a value of
                // another type would throw InvalidCastException here.
                password = ((PasswordHolder)settingItem.Value).Password;
            }
            if (string.IsNullOrEmpty(password))
            {
                return ConnectionResult.CreateFail(loc._(("Password has not been specified."), null, "Connect"));
            }
            var connection = string.Empty;
            // The connection name comes from the selector built in CreateConnectionParameters; if
            // the item or its value is missing, an empty string is passed to login.
            settingItem = connectRequestParameters.ConnectionSettings.GetItemByPath(Vendor.LOGIN_PARAMETERS, Vendor.CONNECTION);
            if (settingItem != null && settingItem.Value is SelectItem si && si.Value is string s)
            {
                connection = s;
            }
            // The login URL uses the plain http scheme on HOST_ADDRESS, with Core.WebApplicationID
            // as the path.
            var uriBuilder = new UriBuilder
            {
                Scheme = Uri.UriSchemeHttp,
                Host = HOST_ADDRESS,
                Path = Core.WebApplicationID,
            };
            O2GTransport.ApplicationID = Core.Instance.BrandingInformation.ApplicationID;
            session = O2GTransport.createSession();
            // Handlers are attached before login so that the Connected status or a login failure
            // raised during login reaches loginCompletion; the request and table handlers then
            // serve every later call.
            session.SessionStatusChanged += OnSessionStatusChanged;
            session.LoginFailed += OnLoginFailed;
            session.RequestCompleted += OnRequestCompleted;
            session.RequestFailed += OnRequestFailed;
            session.TablesUpdates += OnTablesUpdates;
            try
            {
                // A fresh completion source for each Connect, so a result from an earlier session
                // cannot satisfy this wait.
                loginCompletion = new TaskCompletionSource();
                session.login(login, password, uriBuilder.Uri.ToString(), connection);
                // Blocks until OnSessionStatusChanged or OnLoginFailed resolves the task. A login
                // failure arrives as an AggregateException wrapping the error from OnLoginFailed,
                // so the catch reports the inner message; cancellation throws
                // OperationCanceledException, whose own message is used.
                loginCompletion.Task.Wait(connectRequestParameters.CancellationToken);
            }
            catch (Exception ex)
            {
                return ConnectionResult.CreateFail((ex.InnerException ?? ex).Message);
            }
            // Confirms that the session is still Connected after the wait returned, before
            // anything else reads from it.
            if (session.getSessionStatus() != O2GSessionStatusCode.Connected)
            {
                return ConnectionResult.CreateFail(loc._(("Failed to connect!"), null, "Connect"));
            }
            // Every table read and base unit lookup depends on loginRules, so a missing rule set
            // fails the connection here rather than in a later call.
            loginRules = session.getLoginRules();
            if (loginRules == null)
            {
                return ConnectionResult.CreateFail(loc._(("Failed to get login rules."), null, "Connect"));
            }
            // settings and ping are created last, so they exist only after a fully successful
            // connection.
            settings = 냎.SessionSettings.Create(session);
            ping = new Ping();
            return ConnectionResult.CreateSuccess(string.Empty);
        }

        /// <summary>
        /// Builds one LOGIN_PARAMETERS group with a connection selector (demo by default, plus real
        /// and two more entries), a user name and a password. Connect reads them back by the same
        /// group and item names, so these names must stay in step with Connect.
        /// </summary>
        private static IList<SettingItem> CreateConnectionParameters()
        {
            var list = new List<SettingItem>();
            var items = new List<SettingItem>
            {
                new SettingItemSelectorLocalized(Vendor.CONNECTION,
                    new SelectItem(Vendor.CONNECTION_DEMO, Vendor.CONNECTION_DEMO),
                    new List<SelectItem>() {
                        new SelectItem(Vendor.CONNECTION_DEMO, Vendor.CONNECTION_DEMO),
                        new SelectItem(Vendor.CONNECTION_REAL, Vendor.CONNECTION_REAL),
                        new SelectItem("TR", "TR"),
                        new SelectItem("TRR", "TRR"),
                    }),
                new SettingItemString(Vendor.LOGIN_PARAMETER_USER, string.Empty) { Text = loc.key("User") },
                new SettingItemPassword(Vendor.LOGIN_PARAMETER_PASSWORD, new PasswordHolder(string.Empty)) { Text = loc.key("Password") },
            };
            list.Add(new SettingItemGroup(Vendor.LOGIN_PARAMETERS, items));
            return list;
        }

        /// <summary>
        /// Handlers are removed before logout so that events raised while logging out no longer
        /// reach this instance's caches or waiters; the session is then disposed and cleared.
        /// </summary>
        public override void Disconnect()
        {
            ping?.Dispose();
            if (session != null)
            {
                session.SessionStatusChanged -= OnSessionStatusChanged;
                session.LoginFailed -= OnLoginFailed;
                session.TablesUpdates -= OnTablesUpdates;
                session.RequestCompleted -= OnRequestCompleted;
                session.RequestFailed -= OnRequestFailed;
                session.logout();
                session.Dispose();
                session = null;
            }
            // The request IDs belonged to the disposed session, so the map is emptied before any
            // later Connect.
            pendingRequests.Clear();
            base.Disconnect();
        }

        /// <summary>
        /// Returns Disconnected unless the session is Connected; otherwise it sends one ICMP echo
        /// to HOST_ADDRESS. PingTime is set only on a successful reply (a 42 ms round trip gives 42
        /// ms); a failed reply, or an exception that is logged, returns a PingResult without
        /// PingTime.
        /// </summary>
        public override PingResult Ping()
        {
            if (session.getSessionStatus() != O2GSessionStatusCode.Connected)
            {
                return PingResult.Disconnected();
            }
            var pingResult = new PingResult();
            try
            {
                var reply = ping.Send(HOST_ADDRESS);
                if (reply != null && reply.Status == IPStatus.Success)
                {
                    pingResult.PingTime = TimeSpan.FromMilliseconds(reply.RoundtripTime);
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
            return pingResult;
        }

        /// <summary>
        /// Registers the account asset from settings, then reads the Accounts table: from the login
        /// snapshot when the table was loaded by default, otherwise through a refresh request
        /// awaited through pendingRequests. Each row is cached and turned into a MessageAccount.
        /// </summary>
        public override IList<MessageAccount> GetAccounts(CancellationToken token)
        {
            MakeAsset(settings.GetProperty(("ASSET_ID"), string.Empty));
            O2GResponse response;
            if (loginRules.isTableLoadedByDefault(O2GTableType.Accounts))
            {
                response = loginRules.getTableRefreshResponse(O2GTableType.Accounts);
            }
            else
            {
                var refreshTaskCompletion = new TaskCompletionSource<O2GResponse>();
                // Cancelling the token cancels the waiter, which makes the Task.Result below throw
                // an AggregateException holding a TaskCanceledException.
                token.Register(() => refreshTaskCompletion.TrySetCanceled());
                var requestFactory = session.getRequestFactory();
                if (requestFactory == null)
                {
                    throw new Exception(("Failed to get request factory!"));
                }
                var request = requestFactory.createRefreshTableRequest(O2GTableType.Accounts);
                // Registered before sendRequest so that OnRequestCompleted, which can fire on
                // another thread right away, finds the waiter.
                pendingRequests[request.RequestID] = refreshTaskCompletion;
                session.sendRequest(request);
                // Blocks until OnRequestCompleted supplies the response; OnRequestFailed makes
                // this throw an AggregateException carrying the error text.
                response = refreshTaskCompletion.Task.Result;
            }
            if (response == null)
            {
                throw new Exception(("Failed to get accounts response!"));
            }
            var readerFactory = session.getResponseReaderFactory();
            if (readerFactory == null)
            {
                throw new Exception(("Failed to get response reader factory."));
            }
            var accountsReader = readerFactory.createAccountsTableReader(response);
            var accountMessages = new List<MessageAccount>();
            for (var i = 0; i < accountsReader.Count; ++i)
            {
                var account = accountsReader.getRow(i);
                // Caching by AccountID overwrites any earlier row with the same ID, so later
                // symbol, order and PnL lookups see the newest account data.
                accounts[account.AccountID] = account;
                accountMessages.Add(CreateMessageAccount(account));
            }
            return accountMessages;
        }

        /// <summary>
        /// Global rules come first, then three account-specific rules for each cached account whose
        /// MaintenanceType is N. The accounts come from the cache filled by GetAccounts, so an
        /// empty cache gives only the global list.
        /// </summary>
        public override IList<MessageRule> GetRules(CancellationToken token)
        {
            var result = new List<MessageRule>
            {
                new MessageRule { Name = ("CLOSING_ONLY"), Value = false },
                new MessageRule { Name = ("CREATE_NEW_ACCOUNT"), Value = false },
                new MessageRule { Name = ("OTHER_LOGIN"), Value = false },
                new MessageRule { Name = ("DISPLAY_ACCOUNT_MESSAGE"), Value = true },
                new MessageRule { Name = ("EDIT_ACCOUNT_LIMITATIONS"), Value = false },
                new MessageRule { Name = ("EDIT_ACCOUNT_PARAMETER"), Value = false },
                new MessageRule { Name = ("OTHER_LOGIN"), Value = false }
            };
            foreach (var account in accounts.Values)
            {
                if (account.MaintenanceType == ("N"))
                {
                    result.Add(new MessageRule() { Name = ("EDIT_ACCOUNT_LIMITATIONS"), Value = false, AccountId = account.AccountID });
                    result.Add(new MessageRule() { Name = ("EDIT_ACCOUNT_PARAMETER"), Value = false, AccountId = account.AccountID });
                    result.Add(new MessageRule() { Name = ("OTHER_LOGIN"), Value = false, AccountId = account.AccountID });
                }
            }
            return result;
        }

        /// <summary>
        /// Maps an account row to the platform message; it is used both for the initial list and
        /// for every account table update. MaintenanceType picks the netting type: M or D give
        /// Hedging, G or N give Hybrid, H gives FIFO and anything else, null included, gives
        /// Netting.
        /// </summary>
        private MessageAccount CreateMessageAccount(O2GAccountRow account)
        {
            var messageAccount = new MessageAccount
            {
                AccountId = account.AccountID,
                AccountName = account.AccountName,
                AssetId = settings.GetProperty(("ASSET_ID"), string.Empty),
                Balance = account.Balance,
                NettingType = account.MaintenanceType switch
                {
                    ("M") or ("D") => NettingType.Hedging,
                    ("G") or ("N") => NettingType.Hybrid,
                    ("H") => NettingType.FIFO,
                    _ => NettingType.Netting,
                },
                AccountAdditionalInfo = new List<AdditionalInfoItem>()
                {
                    new AdditionalInfoItem()
                    {
                        // General and margin items use sort indexes 3 to 9 and the account
                        // activity items 700 to 760, so each group's items stay together in that
                        // order.
                        GroupInfo = GROUP_GENERAL,
                        SortIndex = 3,
                        NameKey = loc.key(("Total Equity")),
                        Id = ("M2M_EQUITY"),
                        ToolTipKey = loc.key(("Total equity from all orders and all child accounts")),
                        Value = account.M2MEquity,
                        DataType = ComparingType.Double,
                        FormatingType = AdditionalInfoItemFormatingType.DefaultCurrency,
                    },
                    new AdditionalInfoItem()
                    {
                        GroupInfo = GROUP_GENERAL,
                        SortIndex = 4,
                        NameKey = loc.key(("Net Worth")),
                        Id = ("NON_TRADE_EQUITY"),
                        ToolTipKey = loc.key(("Balance + position P&L + External balance")),
                        Value = account.NonTradeEquity,
                        DataType = ComparingType.Double,
                        FormatingType = AdditionalInfoItemFormatingType.DefaultCurrency,
                    },
                    new AdditionalInfoItem()
                    {
                        GroupInfo = GROUP_GENERAL,
                        SortIndex = 5,
                        NameKey = loc.key(("Guaranteed Amount Limit")),
                        Id = ("AMOUNT_LIMIT"),
                        ToolTipKey = loc.key(("The maximum amount that can be traded at a given moment in time")),
                        Value = account.AmountLimit,
                        DataType = ComparingType.Integer,
                        FormatingType = AdditionalInfoItemFormatingType.Default,
                    },
                    new AdditionalInfoItem()
                    {
                        GroupInfo = GROUP_GENERAL,
                        SortIndex = 6,
                        NameKey = loc.key(("Base Unit")),
                        Id = ("BASE_UNIT_SIZE"),
                        ToolTipKey = loc.key(("Based on leverage setting")),
                        Value = account.BaseUnitSize,
                        DataType = ComparingType.Integer,
                        FormatingType = AdditionalInfoItemFormatingType.Default,
                    },
                    new AdditionalInfoItem()
                    {
                        GroupInfo = GROUP_MARGIN,
                        SortIndex = 7,
                        NameKey = loc.key(("Stop out Flag")),
                        Id = ("MARGIN_CALL"),
                        ToolTipKey = "True if stream is stop out" ,
                        Value = GetMarginCallFlagText(account.MarginCallFlag),
                        DataType = ComparingType.NotNumber,
                        FormatingType = AdditionalInfoItemFormatingType.Default,
                    },
                    new AdditionalInfoItem()
                    {
                        GroupInfo = GROUP_MARGIN,
                        SortIndex = 8,
                        NameKey = loc.key(("Margin Call Date")),
                        Id = ("DATE_OF_LAST_MARGIN_CALL"),
                        ToolTipKey = ("Current stop out event. Updated daily at 5:15pm UTC"),
                        Value = account.LastMarginCallDate,
                        DataType = ComparingType.DateTime,
                        FormatingType = AdditionalInfoItemFormatingType.Default,
                    },
                    new AdditionalInfoItem()
                    {
                        GroupInfo = GROUP_MARGIN,
                        SortIndex = 9,
                        NameKey = loc.key(("Correlated Margin Pct.")),
                        Id = ("HEDGE_MARGIN_PCT"),
                        ToolTipKey = string.Empty,
                        Value = account.HedgeMarginPCT,
                        DataType = ComparingType.Double,
                        FormatingType = AdditionalInfoItemFormatingType.Default,
                    },
                    new AdditionalInfoItem()
                    {
                        GroupInfo = GROUP_ACCOUNT_ACTIVITY,
                        SortIndex = 700,
                        NameKey = loc.key(("Account type")),
                        Id = ("ACCOUNT_TYPE_TEXT"),
                        ToolTipKey = ("The type of account."),
                        Value = GetMaintenanceTypeText(account.MaintenanceType),
                        DataType = ComparingType.NotNumber,
                        FormatingType = AdditionalInfoItemFormatingType.Default,
                    },
                    new AdditionalInfoItem()
                    {
                        GroupInfo = GROUP_ACCOUNT_ACTIVITY,
                        SortIndex = 710,
                        NameKey = loc.key(("Account type")),
                        Id = ("ACCOUNT_KIND"),
                        ToolTipKey = ("The kind of account."),
                        Value = account.AccountKind == ("32") ? ("Hedging Enabled") : account.AccountKind == ("36") ? ("Global Hedging Enabled") : account.AccountKind == ("4101") ? ("HedgeP FX Account") : ("Hedging Disabled"),
                        DataType = ComparingType.NotNumber,
                        FormatingType = AdditionalInfoItemFormatingType.Default,
                    },
                    new AdditionalInfoItem()
                    {
                        GroupInfo = GROUP_ACCOUNT_ACTIVITY,
                        SortIndex = 720,
                        NameKey = loc.key(("Margin call")),
                        Id = ("MAINTENANCE_FLAGS"),
                        ToolTipKey = ("Nonempty for margin call accounts."),
                        Value = account.MaintenanceFlag.ToString(),
                        DataType = ComparingType.NotNumber,
                        FormatingType = AdditionalInfoItemFormatingType.Default,
                    },
                    new AdditionalInfoItem()
                    {
                        GroupInfo = GROUP_ACCOUNT_ACTIVITY,
                        SortIndex = 730,
                        NameKey = loc.key(("Account status")),
                        Id = ("ACCOUNT_STATUS"),
                        ToolTipKey = ("The account status."),
                        Value = account.MaintenanceType,
                        DataType = ComparingType.NotNumber,
                        FormatingType = AdditionalInfoItemFormatingType.Default,
                    },
                    new AdditionalInfoItem()
                    {
                        GroupInfo = GROUP_ACCOUNT_ACTIVITY,
                        SortIndex = 740,
                        NameKey = loc.key(("Leverage Profile ID")),
                        Id = ("LEVERAGE_PROFILE_ID"),
                        ToolTipKey = ("The unique identifier of a leverage profile associated with an account."),
                        Value = account.LeverageProfileID,
                        DataType = ComparingType.NotNumber,
                        FormatingType = AdditionalInfoItemFormatingType.Default,
                    },
                    new AdditionalInfoItem()
                    {
                        GroupInfo = GROUP_ACCOUNT_ACTIVITY,
                        SortIndex = 750,
                        NameKey = loc.key(("MaintenanceType")),
                        Id = ("MaintenanceType"),
                        ToolTipKey = ("The account maintenance type."),
                        Value = account.MaintenanceType,
                        DataType = ComparingType.NotNumber,
                        FormatingType = AdditionalInfoItemFormatingType.Default,
                    },
                    new AdditionalInfoItem()
                    {
                        GroupInfo = GROUP_ACCOUNT_ACTIVITY,
                        SortIndex = 760,
                        NameKey = loc.key(("NTR")),
                        Id = ("NTR"),
                        ToolTipKey = string.Empty,
                        Value = account.MaintenanceType,
                        DataType = ComparingType.NotNumber,
                        FormatingType = AdditionalInfoItemFormatingType.Default,
                    },
                },
            };
            return messageAccount;
        } 

        /// <summary>
        /// Turns the one-letter margin call flag into display text; unknown letters and null fall
        /// to the discard arm and give an empty string.
        /// </summary>
        private static string GetMarginCallFlagText(string flag)
        {
            return flag switch
            {
                ("G") => ("Margin call"),
                ("W") => ("Warning"),
                ("Q") => ("Equity stop"),
                ("A") => ("Equity alert"),
                ("H") => ("No margin call"),
                _ => string.Empty,
            };
        }

        /// <summary>
        /// Display text for the maintenance type letter; unknown letters and null give an empty
        /// string.
        /// </summary>
        private static string GetMaintenanceTypeText(string maintenanceType)
        {
            return maintenanceType switch
            {
                ("H") => ("FIFO"),
                ("G") => ("Hedging"),
                ("M") => ("Netting"),
                ("D") => ("Day netting"),
                ("N") => ("Non-hedging"),
                _ => string.Empty,
            };
        }

        /// <summary>
        /// Fixed list of the symbol types this vendor announces; GetSymbols maps each instrument
        /// type onto one of these or onto Unknown.
        /// </summary>
        public override MessageSymbolTypes GetSymbolTypes(CancellationToken token)
        {
            return new MessageSymbolTypes()
            {
                SymbolTypes = new List<SymbolType>
                {
                    SymbolType.Forex,
                    SymbolType.CFD,
                    SymbolType.Equities,
                    SymbolType.Indexes,
                    SymbolType.Crypto,
                }
            };
        }

        /// <summary>
        /// Fixed list of groups with string IDs; it does not depend on the session, so it can be
        /// returned before any table is read.
        /// </summary>
        public override IList<MessageSymbolGroup> GetSymbolGroups(CancellationToken token)
        {
            return new List<MessageSymbolGroup>
            {
                new MessageSymbolGroup { Id = ("10"), GroupName = loc.key(("CFD")) },
                new MessageSymbolGroup { Id = ("1"), GroupName = loc.key(("Currencies")) },
                new MessageSymbolGroup { Id = ("3"), GroupName = loc.key(("Indices")) },
                new MessageSymbolGroup { Id = ("5"), GroupName = loc.key(("Crypto")) },
                new MessageSymbolGroup { Id = ("80"), GroupName = loc.key(("Stocks")) },
                new MessageSymbolGroup { Id = ("90"), GroupName = loc.key(("Options")) },
                new MessageSymbolGroup { Id = ("100"), GroupName = loc.key(("Bonds")) },
            };
        }

        /// <summary>
        /// Reads the Offers table in the same way GetAccounts reads Accounts, caches every offer by
        /// OfferID and turns it into a symbol. Lot limits come from the trading settings provider
        /// for the first cached account, so GetAccounts must run first or this throws No accounts.
        /// </summary>
        public override IList<MessageSymbol> GetSymbols(CancellationToken token)
        {
            O2GResponse response;
            if (loginRules.isTableLoadedByDefault(O2GTableType.Offers))
            {
                response = loginRules.getTableRefreshResponse(O2GTableType.Offers);
            }
            else
            {
                var refreshTaskCompletion = new TaskCompletionSource<O2GResponse>();
                token.Register(() => refreshTaskCompletion.TrySetCanceled());
                var requestFactory = session.getRequestFactory();
                if (requestFactory == null)
                {
                    throw new Exception(("Failed to get request factory!"));
                }
                var request = requestFactory.createRefreshTableRequest(O2GTableType.Offers);
                pendingRequests[request.RequestID] = refreshTaskCompletion;
                session.sendRequest(request);
                response = refreshTaskCompletion.Task.Result;
            }
            if (response == null)
            {
                throw new Exception(("Failed at getting offers response!"));
            }
            var responseReaderFactory = session.getResponseReaderFactory();
            if (responseReaderFactory == null)
            {
                throw new Exception(("Failed to get response reader factory."));
            }
            var account = accounts.Values.FirstOrDefault();
            if (account == null)
            {
                throw new Exception(("No accounts!"));
            }
            var tradingSettingProvider = loginRules.getTradingSettingsProvider();
            if (tradingSettingProvider == null)
            {
                throw new Exception(("Failed to get trading settings provider."));
            }
            var offersReader = responseReaderFactory.createOffersTableReader(response);
            var list = new List<MessageSymbol>();
            for (var i = 0; i < offersReader.Count; ++i)
            {
                var offerRow = offersReader.getRow(i);
                offers[offerRow.OfferID] = offerRow;
                // The provider gives quantities in base units; dividing by the base unit turns
                // them into lots. For example, a minimum of 1000, a maximum of 50000000 and a base
                // unit of 1000 give MinLot 1 and MaxLot 50000.
                var baseUnitSize = tradingSettingProvider.getBaseUnitSize(offerRow.Instrument, account);
                var maxQuantity = tradingSettingProvider.getMaxQuantity(offerRow.Instrument, account);
                var minQuantity = tradingSettingProvider.getMinQuantity(offerRow.Instrument, account);
                var symbol = new MessageSymbol(offerRow.OfferID)
                {
                    Name = offerRow.Instrument,
                    SymbolType = offerRow.InstrumentType switch
                    {
                        O2GInstrumentType.Forex or O2GInstrumentType.Bullion => SymbolType.Forex,
                        O2GInstrumentType.Crypto => SymbolType.Crypto,
                        O2GInstrumentType.Indices or O2GInstrumentType.FXIndex => SymbolType.Indexes,
                        O2GInstrumentType.Shares or O2GInstrumentType.CFDShares => SymbolType.Equities,
                        O2GInstrumentType.Commodity or O2GInstrumentType.Treasury => SymbolType.CFD,
                        _ => SymbolType.Unknown,
                    },
                    Description = SymbolDefaultDescriptions.GetDefaultDescription(offerRow.Instrument),
                    ProductAssetId = offerRow.ContractCurrency,
                    VariableTickList = new List<VariableTick> { new VariableTick(offerRow.PointSize, offerRow.ContractMultiplier / Math.Pow(10, -offerRow.PointSize), offerRow.Digits) },
                    QuotingType = SymbolQuotingType.TwoSided,
                    MinLot = minQuantity / baseUnitSize,
                    MaxLot = maxQuantity / baseUnitSize,
                    LotStep = 1,
                    LotSize = baseUnitSize,
                    NotionalValueStep = baseUnitSize,
                    SessionsContainerId = ("Sessions"),
                    VolumeType = SymbolVolumeType.Contracts,
                };
                // Each offer's contract currency is pushed as an asset, so a shared currency is
                // pushed again for every symbol that uses it.
                MakeAsset(offerRow.ContractCurrency);
                if (symbol.SymbolType == SymbolType.Forex)
                {
                    // For Forex symbols the part after the slash becomes the quoting asset, so
                    // EUR/USD gives USD; a name without exactly one slash gives
                    // DefaultQuotingCurrency.
                    Parse(offerRow.Instrument, out var ba, out var qa);
                    MakeAsset(qa);
                    symbol.QuotingCurrencyAssetID = qa;
                }
                list.Add(symbol);
            }
            return list;
        }
        
        /// <summary>
        /// One container whose ID, Sessions, matches the SessionsContainerId that GetSymbols gives
        /// every symbol. Its single set lists Sunday to Thursday with one full session starting at
        /// 22:00 and ending at 21:45.
        /// </summary>
        public override IList<MessageSessionsContainer> GetSessions(CancellationToken token)
        {
            var result = new List<MessageSessionsContainer>
            {
                new MessageSessionsContainer
                {
                    Id = ("Sessions"),
                    Name = ("Trading hours"),
                    SessionsSets = new SessionsSet[]
                    {
                        new SessionsSet()
                        {
                            Days = new[]
                            {
                                DayOfWeek.Sunday, DayOfWeek.Monday, DayOfWeek.Tuesday, DayOfWeek.Wednesday, DayOfWeek.Thursday,

                            },
                            Sessions = new[]
                            {
                                new Session(("Trading session"), new TimeSpan(22, 0, 0), new TimeSpan(21, 45, 0), SessionType.FullSession, false)
                            }
                        }
                    }
                }
            };
            return result;
        }

        /// <summary>
        /// Splits on the delimiter and accepts the result only when it has exactly two parts and
        /// the first is nonempty. EUR/USD gives EUR and USD, while XAUUSD, /USD or A/B/C give the
        /// whole input as the base and DefaultQuotingCurrency as the quote. EUR/ is still accepted
        /// and gives an empty quote.
        /// </summary>
        internal static void Parse(string symbol, out string? baseAssetName, out string? quotingAssetName, char delimiter = '/')
        {
            var bq = symbol.Split(delimiter);
            if((bq.Length == 2) && (bq[0].Length > 0))
            {
                baseAssetName = bq[0];
                quotingAssetName = bq[1];
            }
            else
            {
                baseAssetName = symbol;
                quotingAssetName = ("DefaultQuotingCurrency");
            }
        }

        /// <summary>
        /// Does nothing for symbols missing from the offers cache. After the set for the requested
        /// kind is updated, a status T request is sent when the symbol has a subscription of either
        /// kind and the cached offer row does not already show T.
        /// </summary>
        public override void SubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            if (!offers.TryGetValue(parameters.SymbolId, out var offerRow))
            {
                return;
            }
            switch (parameters.SubscribeType)
            {
                case SubscribeQuoteType.Quote:
                    quoteSubscriptions.Add(parameters.SymbolId);
                    break;
                case SubscribeQuoteType.Level2:
                    domSubscriptions.Add(parameters.SymbolId);
                    break;
            }
            if((quoteSubscriptions.Contains(parameters.SymbolId) || domSubscriptions.Contains(parameters.SymbolId)) && (offerRow.SubscriptionStatus != ("T")))
                 SetSubscriptionStatus(offerRow.OfferID, ("T"));
        }

        /// <summary>
        /// Removing one kind leaves the feed on while the other kind remains, and status D is sent
        /// only when neither set holds the symbol and the cached row does not show D. For example,
        /// with Quote and Level2 both active, removing Quote sends nothing, and removing Level2
        /// afterwards sends D.
        /// </summary>
        public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            if (!offers.TryGetValue(parameters.SymbolId, out var offerRow))
            {
                return;
            }
            switch (parameters.SubscribeType)
            {
                case SubscribeQuoteType.Quote:
                    quoteSubscriptions.Remove(parameters.SymbolId);
                    break;
                case SubscribeQuoteType.Level2:
                    domSubscriptions.Remove(parameters.SymbolId);
                    break;
            }
            if(!quoteSubscriptions.Contains(parameters.SymbolId) && !domSubscriptions.Contains(parameters.SymbolId) && (offerRow.SubscriptionStatus != ("D")))
                SetSubscriptionStatus(offerRow.OfferID, ("D"));
        }

        /// <summary>
        /// Sends a CreateEntityOrder request carrying the offer ID and the new status. The request
        /// is not put in pendingRequests, so the caller does not wait and OnRequestCompleted
        /// ignores the reply. A missing request factory returns silently, while a request that
        /// cannot be built throws with the factory's last error.
        /// </summary>
        private void SetSubscriptionStatus(string symbolId, string status)
        {
            var requestFactory = session.getRequestFactory();
            if (requestFactory == null)
            {
                return;
            }
            var valueMap = requestFactory.createValueMap();
            valueMap.setString(O2GRequestParamsEnum.Command, ("CreateEntityOrder"));
            valueMap.setString(O2GRequestParamsEnum.SubscriptionStatus, status);
            valueMap.setString(O2GRequestParamsEnum.OfferID, symbolId);
            var request = requestFactory.createOrderRequest(valueMap);
            if (request == null)
            {
                throw new Exception(("Cannot set subscription status!:") + requestFactory.getLastError());
            }
            session.sendRequest(request);
        }

        /// <summary>
        /// Derives the history the session can serve from the request factory's timeframes; without
        /// a factory or timeframes it returns default metadata.
        /// </summary>
        public override HistoryMetadata GetHistoryMetadata(CancellationToken cancelationToken)
        {
            var timeframeCollection = session.getRequestFactory()?.Timeframes;
            if (timeframeCollection == null)
            {
                return new HistoryMetadata();
            }
            var aggregations = new List<string>();
            if(timeframeCollection.Any(x => (x.Unit == O2GTimeframeUnit.Tick) && (x.Size == 1)))
            {
                aggregations.Add(("Period"));
            }
            if (timeframeCollection.Any(x => x.Unit != O2GTimeframeUnit.Tick))
            {
                aggregations.Add(("Ticks"));
            }
            var historyMetadata = new HistoryMetadata()
            {
                AllowedAggregations = aggregations.ToArray(),
                AllowedPeriodsHistoryAggregationTime = timeframeCollection.Where(x => x.Unit != O2GTimeframeUnit.Tick).Select(x => x.Unit switch
                {
                    O2GTimeframeUnit.Min => new Period(BasePeriod.Minute, x.Size),
                    O2GTimeframeUnit.Hour => new Period(BasePeriod.Hour, x.Size),
                    O2GTimeframeUnit.Day => new Period(BasePeriod.Day, x.Size),
                    O2GTimeframeUnit.Week => new Period(BasePeriod.Week, x.Size),
                    O2GTimeframeUnit.Month => new Period(BasePeriod.Month, x.Size),
                    O2GTimeframeUnit.Year => new Period(BasePeriod.Year, x.Size),
                    _ => throw new Exception(("O2GTimeframeUnit unknown."))
                }).ToArray() ?? Array.Empty<Period>(),
                AllowedHistoryTypesHistoryAggregationTime = new HistoryType[]
                {
                    HistoryType.Ask,
                    HistoryType.Bid,
                },
                AllowedHistoryTypesHistoryAggregationTick = new HistoryType[] { HistoryType.BidAsk },
                DownloadingStep_Tick = TimeSpan.FromHours(1),
                DownloadingStep_Minute = TimeSpan.FromMinutes(settings.GetProperty(("DOWNLOADING_STEP_MINUTE"), 300)),
                DownloadingStep_Day = TimeSpan.FromDays(settings.GetProperty(("DOWNLOADING_STEP_DAY"), 300)),
            };
            return historyMetadata;
        }

        /// <summary>
        /// Resolves the symbol's offer, picks a row-to-item converter and an O2G timeframe from the
        /// aggregation, then fetches the data in chunks through LoadHistoryChunk. An unknown
        /// symbol, a missing factory, an unsupported history type or a timeframe the session lacks
        /// returns an empty list; only an unmapped base period throws.
        /// </summary>
        public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters)
        {
            var list = new List<IHistoryItem>();
            if (!offers.TryGetValue(requestParameters.SymbolId, out var offerRow))
            {
                return list;
            }
            var requestFactory = session.getRequestFactory();
            if (requestFactory == null)
            {
                return list;
            }
            Func<O2GMarketDataSnapshotResponseReader, int, IHistoryItem> createBar;
            switch (requestParameters.Aggregation)
            {
                case HistoryAggregationTick tick:
                {
                    if (tick.HistoryType != HistoryType.BidAsk)
                    {
                        return list;
                    }
                    // A tick carries only bid and ask, timed by the snapshot row's date.
                    createBar = (reader, index) => new HistoryItemTick
                    {
                        TicksLeft = reader.getDate(index).Ticks,
                        Bid = reader.getBid(index),
                        Ask = reader.getAsk(index),
                    };
                    // Only a tick timeframe of size 1 is used; without one the result is empty.
                    var tickTimeframe = requestFactory.Timeframes.Where(x => x.Unit == O2GTimeframeUnit.Tick).FirstOrDefault(x => x.Size == 1);
                    if (tickTimeframe == null)
                    {
                        return list;
                    }
                    // Rows per request: the ID-keyed TICKS_COUNT lookup, given 300, is evaluated
                    // first, and its result is passed as the second argument of the unit-keyed
                    // lookup.
                    var count = settings.GetProperty($"TICKS_COUNT_{(int)tickTimeframe.Unit}", settings.GetProperty("TICKS_COUNT_" + tickTimeframe.ID, 300));
                    var toTime = requestParameters.ToTime;
                    // The request range starts one second before FromTime so the loop can detect
                    // that it has reached the start; items earlier than FromTime are filtered out
                    // when they are inserted.
                    var fromTime = requestParameters.FromTime.AddSeconds(-1);
                    // Walks backward from ToTime: each chunk ends at the earliest time loaded so
                    // far, its in-range items are put in front, and the loop ends on an empty
                    // chunk or when the earliest time is within one second of FromTime. For
                    // example, with FromTime 10:00:00, a chunk starting at 10:00:00.8 ends the
                    // loop because 0.8 s is at most 1 s.
                    while (true)
                    {
                        if (requestParameters.CancellationToken.IsCancellationRequested)
                        {
                            return list;
                        }
                        var historyItems = LoadHistoryChunk(offerRow, fromTime, toTime, requestFactory, tickTimeframe, count, createBar, requestParameters.CancellationToken);
                        if (!historyItems.Any())
                        {
                            break;
                        }
                        // Inserting at index 0 puts each older chunk ahead of the newer ones
                        // already in the list.
                        list.InsertRange(0, historyItems.Where(x => x.TicksLeft >= requestParameters.FromTime.Ticks));
                        toTime = historyItems.First().TimeLeft;
                        if ((toTime - requestParameters.FromTime) <= TimeSpan.FromSeconds(1.0))
                        {
                            break;
                        }
                    }
                    // A second pass makes the timestamps strictly increasing, because several
                    // ticks can share one time. Ticks at T, T and T become T, T+1 and T+2 in
                    // 100-nanosecond DateTime ticks, and because lastTicks starts one below
                    // FromTime, any tick earlier than FromTime is raised to FromTime.
                    fromTime = requestParameters.FromTime;
                    var lastTicks = fromTime.Ticks - 1;
                    foreach (var item in list)
                    {
                        if (requestParameters.CancellationToken.IsCancellationRequested)
                        {
                            return list;
                        }
                        if (item.TicksLeft <= lastTicks)
                        {
                            item.TicksLeft = lastTicks + 1;
                        }
                        lastTicks = item.TicksLeft;
                    }
                    break;
                }
                case HistoryAggregationTime interval:
                {
                    // Bars are built from either the bid or the ask columns, with the row volume
                    // stored in Ticks; any other history type returns an empty list.
                    switch (interval.HistoryType)
                    {
                        case HistoryType.Bid:
                            createBar = (reader, index) => new HistoryItemBar
                            {
                                TicksLeft = reader.getDate(index).Ticks,
                                Open = reader.getBidOpen(index),
                                High = reader.getBidHigh(index),
                                Low = reader.getBidLow(index),
                                Close = reader.getBidClose(index),
                                Ticks = reader.getVolume(index),
                            };
                            break;
                        case HistoryType.Ask:
                            createBar = (reader, index) => new HistoryItemBar
                            {
                                TicksLeft = reader.getDate(index).Ticks,
                                Open = reader.getAskOpen(index),
                                High = reader.getAskHigh(index),
                                Low = reader.getAskLow(index),
                                Close = reader.getAskClose(index),
                                Ticks = reader.getVolume(index),
                            };
                            break;
                        default:
                            return list;
                    }
                    O2GTimeframeUnit unit;
                    // Maps the base period to an O2G unit, and the timeframe must then also match
                    // the multiplier: a 15-minute period needs an O2G Min timeframe of size 15, or
                    // the result is empty.
                    switch (interval.Period.BasePeriod)
                    {
                        case BasePeriod.Minute:
                            unit = O2GTimeframeUnit.Min;
                            break;
                        case BasePeriod.Hour:
                            unit = O2GTimeframeUnit.Hour;
                            break;
                        case BasePeriod.Day:
                            unit = O2GTimeframeUnit.Day;
                            break;
                        case BasePeriod.Week:
                            unit = O2GTimeframeUnit.Week;
                            break;
                        case BasePeriod.Month:
                            unit = O2GTimeframeUnit.Month;
                            break;
                        case BasePeriod.Year:
                            unit = O2GTimeframeUnit.Year;
                            break;
                        default:
                            throw new Exception(("Unknow Base Period"));
                    }
                    bool predicate(O2GTimeframe x) => x.Unit == unit;
                    var timeframe = requestFactory.Timeframes.Where(predicate).Where(x => x.Size == interval.Period.PeriodMultiplier).FirstOrDefault();
                    if (timeframe == null)
                    {
                        return list;
                    }
                    var count = settings.GetProperty($"TICKS_COUNT_{(int)timeframe.Unit}", settings.GetProperty("TICKS_COUNT_" + timeframe.ID, 300));
                    // The interval is split into pieces that each span count bars. With count 300
                    // and a 1-minute period each piece covers 300 minutes (5 hours) and costs one
                    // request, and the results are appended in the order Split returns the pieces.
                    foreach (var dateTimeInterval in requestParameters.Interval.Split(TimeSpan.FromTicks(count * interval.Period.Ticks)).ToArray())
                    {
                        if (requestParameters.CancellationToken.IsCancellationRequested)
                        {
                            return list;
                        }
                        list.AddRange(LoadHistoryChunk(offerRow, dateTimeInterval.From, dateTimeInterval.To, requestFactory, timeframe, count, createBar, requestParameters.CancellationToken));
                    }
                    break;
                }
                default:
                    return list;
            }
            return list;
        }
        /// <summary>
        /// Sends one market data snapshot request for up to count rows between fromTime and toTime
        /// and converts each returned row with createBar. The waiter is registered before sending
        /// and removed in finally, so a reply arriving after this method returns is ignored; the
        /// token registration is disposed on return by the using declaration.
        /// </summary>
        private List<IHistoryItem> LoadHistoryChunk(O2GOfferRow offer, DateTime fromTime, DateTime toTime, O2GRequestFactory requestFactory, O2GTimeframe timeframe, int count, Func<O2GMarketDataSnapshotResponseReader, int, IHistoryItem> createBar, CancellationToken token)
        {
            var refreshTaskCompletion = new TaskCompletionSource<O2GResponse>();
            var list = new List<IHistoryItem>();
            var marketDataSnapshotRequest = requestFactory.createMarketDataSnapshotRequestInstrument(offer.Instrument, timeframe, count);
            if (marketDataSnapshotRequest == null)
            {
                return list;
            }
            requestFactory.fillMarketDataSnapshotRequestTime(marketDataSnapshotRequest, fromTime, toTime, true, O2GCandleOpenPriceMode.PreviousClose);
            using var register = token.Register(() => refreshTaskCompletion.TrySetCanceled());
            pendingRequests[marketDataSnapshotRequest.RequestID] = refreshTaskCompletion;
            session.sendRequest(marketDataSnapshotRequest);
            try
            {
                // Blocks until the reply arrives. A cancellation or a failed request surfaces as
                // an AggregateException from Result, and the finally block still removes the
                // entry.
                var response = refreshTaskCompletion.Task.Result;
                if (response == null)
                {
                    return list;
                }
                var o2GResponseReaderFactory = session.getResponseReaderFactory();
                if (o2GResponseReaderFactory == null)
                {
                    return list;
                }
                var marketDataSnapshotReader = o2GResponseReaderFactory.createMarketDataSnapshotReader(response);
                if (marketDataSnapshotReader == null)
                {
                    return list;
                }
                // A single row dated before fromTime counts as no data; in the tick loop this
                // empty chunk ends the backward walk.
                if (marketDataSnapshotReader.Count == 1 && (marketDataSnapshotReader.getDate(0) < fromTime))
                {
                    return list;
                }
                for (var i = 0; i < marketDataSnapshotReader.Count; ++i)
                {
                    list.Add(createBar(marketDataSnapshotReader, i));
                }
                return list;
            }
            finally
            {
                pendingRequests.TryRemove(marketDataSnapshotRequest.RequestID, out var _);
            }
        }

        /// <summary>
        /// For each cached account it reads the Orders table (the login snapshot when loaded by
        /// default, otherwise a refresh request for that account) and maps every row with
        /// MapMessageOpenOrder. A row that MapMessageOpenOrder cannot map throws and fails the
        /// whole call.
        /// </summary>
        public override IList<MessageOpenOrder> GetPendingOrders(CancellationToken token)
        {
            var result = new List<MessageOpenOrder>();
            foreach (var account in accounts.Values)
            {
                O2GResponse response;
                if (loginRules.isTableLoadedByDefault(O2GTableType.Orders))
                {
                    response = loginRules.getTableRefreshResponse(O2GTableType.Orders);
                }
                else
                {
                    var refreshTaskCompletion = new TaskCompletionSource<O2GResponse>();
                    token.Register(() => refreshTaskCompletion.TrySetCanceled());
                    var requestFactory = session.getRequestFactory();
                    if (requestFactory == null)
                    {
                        throw new Exception(("Failed to get request factory!"));
                    }
                    var request = requestFactory.createRefreshTableRequestByAccount(O2GTableType.Orders, account.AccountID);
                    pendingRequests[request.RequestID] = refreshTaskCompletion;
                    session.sendRequest(request);
                    response = refreshTaskCompletion.Task.Result;
                }
                if (response == null)
                {
                    throw new Exception(("Failed at getting orders account response!"));
                }
                var responseReaderFactory = session.getResponseReaderFactory();
                if (responseReaderFactory == null)
                {
                    throw new Exception(("Failed to get response reader factory."));
                }
                var ordersTableReader = responseReaderFactory.createOrdersTableReader(response);
                for (var j = 0; j < ordersTableReader.Count; ++j)
                {
                    var orderRow = ordersTableReader.getRow(j);
                    var messageOpenOrder = new MessageOpenOrder(orderRow.OfferID);
                    MapMessageOpenOrder(messageOpenOrder, orderRow);
                    result.Add(messageOpenOrder);
                }
            }
            return result;
        }

        /// <summary>
        /// Reads the Trades table, caches the rows by TradeID for CalculatePnL and converts each
        /// one with CreateMessageOpenPosition. That conversion needs the offer in the cache, so
        /// GetSymbols must run first.
        /// </summary>
        public override IList<MessageOpenPosition> GetPositions(CancellationToken token)
        {
            O2GResponse response;
            if (loginRules.isTableLoadedByDefault(O2GTableType.Trades))
            {
                response = loginRules.getTableRefreshResponse(O2GTableType.Trades);
            }
            else
            {
                var refreshTaskCompletion = new TaskCompletionSource<O2GResponse>();
                token.Register(() => refreshTaskCompletion.TrySetCanceled());
                var requestFactory = session.getRequestFactory();
                if (requestFactory == null)
                {
                    throw new Exception(("Failed to get request factory!"));
                }
                var request = requestFactory.createRefreshTableRequest(O2GTableType.Trades);
                pendingRequests[request.RequestID] = refreshTaskCompletion;
                session.sendRequest(request);
                response = refreshTaskCompletion.Task.Result;
            }
            if (response == null)
            {
                throw new Exception(("Failed at getting trades response!"));
            }
            var responseReaderFactory = session.getResponseReaderFactory();
            if (responseReaderFactory == null)
            {
                throw new Exception(("Failed to get response reader factory."));
            }
            var tradesTableReader = responseReaderFactory.createTradesTableReader(response);
            var result = new List<MessageOpenPosition>();
            for (var i = 0; i < tradesTableReader.Count; ++i)
            {
                var position = tradesTableReader.getRow(i);
                trades[position.TradeID] = position;
                result.Add(CreateMessageOpenPosition(position));
            }
            return result;
        }

        /// <summary>
        /// Builds the value map from the request, marks it CreateOrder, sends it and blocks until
        /// the reply, then returns the server's order ID. Problems with the factory, request or
        /// reader come back as error results, but CreateOrderValueMap throws for an unknown symbol,
        /// account, order type or time in force.
        /// </summary>
        public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters placeOrderRequest)
        {
            var requestFactory = session.getRequestFactory();
            if(requestFactory == null)
                return TradingOperationResult.CreateError(placeOrderRequest.RequestId, ("Failed to get request factory."));
            var valueMap = CreateOrderValueMap(requestFactory, placeOrderRequest);
            valueMap.setString(O2GRequestParamsEnum.Command, "CreateOrder");
            var request = requestFactory.createOrderRequest(valueMap);
            if (request == null)
            {
                return TradingOperationResult.CreateError(placeOrderRequest.RequestId, requestFactory.getLastError());
            }
            var refreshTaskCompletion = new TaskCompletionSource<O2GResponse>();
            placeOrderRequest.CancellationToken.Register(() => refreshTaskCompletion.TrySetCanceled());
            pendingRequests[request.RequestID] = refreshTaskCompletion;
            session.sendRequest(request);
            // A reply reported through OnRequestFailed surfaces here as an AggregateException, not
            // as an error result.
            var response = refreshTaskCompletion.Task.Result;
            if (response == null)
            {
                return TradingOperationResult.CreateError(placeOrderRequest.RequestId, ("Failed at placing order response!"));
            }
            var readerFactory = session.getResponseReaderFactory();
            if (readerFactory == null)
            {
                return TradingOperationResult.CreateError(placeOrderRequest.RequestId, ("Failed to get response reader factory."));
            }
            var orderResult = readerFactory.createOrderResponseReader(response);
            if (orderResult == null)
            {
                return TradingOperationResult.CreateError(placeOrderRequest.RequestId, ("Failed to get order response reader."));
            }
            return TradingOperationResult.CreateSuccess(placeOrderRequest.RequestId, orderResult.OrderID);
        }

        /// <summary>
        /// Takes the same path as PlaceOrder, but the map is sent as EditOrder with the existing
        /// OrderID, so every field, quantity included, is rebuilt from the modify request.
        /// </summary>
        public override TradingOperationResult ModifyOrder(ModifyOrderRequestParameters modifyRequest)
        {
            var requestFactory = session.getRequestFactory();
            if (requestFactory == null)
                return TradingOperationResult.CreateError(modifyRequest.RequestId, ("Failed to get request factory."));
            var valueMap = CreateOrderValueMap(requestFactory, modifyRequest);
            valueMap.setString(O2GRequestParamsEnum.Command, ("EditOrder"));
            valueMap.setString(O2GRequestParamsEnum.OrderID, modifyRequest.OrderId);

            var request = requestFactory.createOrderRequest(valueMap);
            if (request == null)
            {
                return TradingOperationResult.CreateError(modifyRequest.RequestId, requestFactory.getLastError());
            }
            var refreshTaskCompletion = new TaskCompletionSource<O2GResponse>();
            modifyRequest.CancellationToken.Register(() => refreshTaskCompletion.TrySetCanceled());
            pendingRequests[request.RequestID] = refreshTaskCompletion;
            session.sendRequest(request);
            var response = refreshTaskCompletion.Task.Result;
            if (response == null)
            {
                return TradingOperationResult.CreateError(modifyRequest.RequestId, ("Failed at placing order response!"));
            }
            var readerFactory = session.getResponseReaderFactory();
            if (readerFactory == null)
            {
                return TradingOperationResult.CreateError(modifyRequest.RequestId, ("Failed to get response reader factory."));
            }
            var orderResult = readerFactory.createOrderResponseReader(response);
            if (orderResult == null)
            {
                return TradingOperationResult.CreateError(modifyRequest.RequestId, ("Failed to get order response reader."));
            }
            return TradingOperationResult.CreateSuccess(modifyRequest.RequestId, orderResult.OrderID);
        }

        /// <summary>
        /// Closes a position by placing an opposite-side market order for CloseQuantity tied to the
        /// position. Because PositionId is set, CreateOrderValueMap adds it as TradeID and picks
        /// order type OCO instead of OM.
        /// </summary>
        public override TradingOperationResult ClosePosition(ClosePositionRequestParameters positionInfo)
        {
            return PlaceOrder(new PlaceOrderRequestParameters()
            {
                SymbolId = positionInfo.Position.Symbol.Id,
                AccountId = positionInfo.Position.Account.Id,
                Side = positionInfo.Position.Side == Side.Buy ? Side.Sell : Side.Buy,
                Quantity = positionInfo.CloseQuantity,
                TimeInForce = TimeInForce.GoodTillCancel,
                OrderTypeId = ("AtMarket"),
                PositionId = positionInfo.Position.Id,
            });
        }

        /// <summary>
        /// Sends DeleteOrder with the order ID and the account of the attached order, or null when
        /// the order or its account is unknown. The rest follows PlaceOrder: it blocks on the reply
        /// and returns the order ID from the response reader.
        /// </summary>
        public override TradingOperationResult CancelOrder(CancelOrderRequestParameters cancelOrderRequestParameters)
        {
            var requestFactory = session.getRequestFactory();
            if (requestFactory == null)
                return TradingOperationResult.CreateError(cancelOrderRequestParameters.RequestId, ("Failed to get request factory."));
            var valueMap = requestFactory.createValueMap();
            valueMap.setString(O2GRequestParamsEnum.Command, ("DeleteOrder"));
            valueMap.setString(O2GRequestParamsEnum.OrderID, cancelOrderRequestParameters.OrderId);
            valueMap.setString(O2GRequestParamsEnum.AccountID, cancelOrderRequestParameters.Order?.Account?.Id);
            var request = requestFactory.createOrderRequest(valueMap);
            if (request == null)
            {
                return TradingOperationResult.CreateError(cancelOrderRequestParameters.RequestId, requestFactory.getLastError());
            }
            var refreshTaskCompletion = new TaskCompletionSource<O2GResponse>();
            cancelOrderRequestParameters.CancellationToken.Register(() => refreshTaskCompletion.TrySetCanceled());
            pendingRequests[request.RequestID] = refreshTaskCompletion;
            session.sendRequest(request);
            var response = refreshTaskCompletion.Task.Result;
            if (response == null)
            {
                return TradingOperationResult.CreateError(cancelOrderRequestParameters.RequestId, ("Failed at placing order response!"));
            }
            var readerFactory = session.getResponseReaderFactory();
            if (readerFactory == null)
            {
                return TradingOperationResult.CreateError(cancelOrderRequestParameters.RequestId, ("Failed to get response reader factory."));
            }
            var orderResult = readerFactory.createOrderResponseReader(response);
            if (orderResult == null)
            {
                return TradingOperationResult.CreateError(cancelOrderRequestParameters.RequestId, ("Failed to get order response reader."));
            }
            return TradingOperationResult.CreateSuccess(cancelOrderRequestParameters.RequestId, orderResult.OrderID);
        }

        /// <summary>
        /// Gross PnL is the price difference times lots times the base unit, in the symbol's
        /// quoting currency. For example, open 1.1000, close 1.1050, quantity 2 and a base unit of
        /// 1000 give 0.005 × 2 × 1000 = 10. The fee is the cached trade's commission in the
        /// ASSET_ID asset, and NetPnL is set only when that asset equals the quoting currency.
        /// </summary>
        public override PnL CalculatePnL(PnLRequestParameters parameters)
        {
            if (!offers.TryGetValue(parameters.Symbol.Id, out var offerRow))
            {
                throw new Exception(("Failed to find offer for symbol."));
            }
            if (!accounts.TryGetValue(parameters.Account.Id, out var account))
            {
                throw new Exception(("Failed to find account for account id."));
            }
            var tradingSettingProvider = loginRules.getTradingSettingsProvider();
            if (tradingSettingProvider == null)
            {
                throw new Exception(("Failed to get trading settings provider."));
            }
            var baseUnitSize = tradingSettingProvider.getBaseUnitSize(offerRow.Instrument, account);
            var pnL = new PnL
            {
                GrossPnL = new PnLItem
                {
                    Value = (parameters.ClosePrice - parameters.OpenPrice) * parameters.Quantity * baseUnitSize,
                    AssetID = parameters.Symbol.QuotingCurrency.Id,
                },
            };
            if (!string.IsNullOrEmpty(parameters.PositionId) && trades.TryGetValue(parameters.PositionId, out var position))
            {
                pnL.Fee = new PnLItem { Value = position.Commission, AssetID = settings.GetProperty(("ASSET_ID"), string.Empty) };
                if (pnL.Fee.AssetID == pnL.GrossPnL.AssetID)
                {
                    pnL.NetPnL = new PnLItem { Value = pnL.GrossPnL.Value + pnL.Fee.Value, AssetID = pnL.GrossPnL.AssetID };
                }
            }
            return pnL;
        }

        /// <summary>
        /// Shared by PlaceOrder and ModifyOrder. Lots become an integer amount: a base unit of 1000
        /// and a quantity of 2.5 give 2500, and the cast drops any fraction, so 1000 × 1.2345 gives
        /// 1234.
        /// </summary>
        private O2GValueMap CreateOrderValueMap(O2GRequestFactory requestFactory, OrderRequestParameters parameters)
        {
            if (!offers.TryGetValue(parameters.SymbolId, out var offerRow))
            {
                throw new Exception(("Failed to find offer for symbol."));
            }
            if (!accounts.TryGetValue(parameters.AccountId, out var account))
            {
                throw new Exception(("Failed to find account for account id."));
            }
            var baseUnitSize = loginRules.getTradingSettingsProvider().getBaseUnitSize(offerRow.Instrument, account);
            var res = requestFactory.createValueMap();
            res.setString(O2GRequestParamsEnum.AccountID, parameters.AccountId);
            res.setString(O2GRequestParamsEnum.OfferID, parameters.SymbolId);
            res.setInt(O2GRequestParamsEnum.Amount, (int)(baseUnitSize * parameters.Quantity));
            res.setString(O2GRequestParamsEnum.BuySell, parameters.Side == Side.Buy ? ("B") : ("S"));
            res.setString(O2GRequestParamsEnum.TimeInForce, parameters.TimeInForce switch
            {
                TimeInForce.FOK => ("FOK"),
                TimeInForce.GoodTillDay => ("GTD"),
                TimeInForce.IOC => ("IOC"),
                TimeInForce.GoodTillCancel => ("GTC"),
                TimeInForce.Day => ("DAY"),
                _ => throw new Exception(("Unknow time in force.")),
            });
            // Only Day orders get an ExpireDate, written as month/day/year with 24-hour time from
            // ExpirationTime.
            if(parameters.TimeInForce == TimeInForce.Day)
            {
                res.setString(O2GRequestParamsEnum.ExpireDate, parameters.ExpirationTime.ToString(("MM/dd/yyyy H:mm:ss")));
            }
            // A position ID makes the order refer to that trade, which ClosePosition relies on to
            // close the right position.
            if (!string.IsNullOrEmpty(parameters.PositionId))
            {
                res.setString(O2GRequestParamsEnum.TradeID, parameters.PositionId);
            }
            if (!string.IsNullOrEmpty(parameters.Comment))
            {
                res.setString(O2GRequestParamsEnum.CustomID, parameters.Comment);
            }
            // AtMarket becomes OM, or OCO when tied to a position. StopLimit sends LE at Price,
            // Stop sends SE at TriggerPrice, and TrailingStop sends SE with the trail offset as
            // Rate and PegTypeStop set to 1; any other ID throws.
            var orderType = parameters.OrderTypeId;
            switch(orderType)
            {
                case ("AtMarket"):
                    res.setString(O2GRequestParamsEnum.OrderType, string.IsNullOrEmpty(parameters.PositionId) ? ("OM") : ("OCO"));
                    break;
                case ("StopLimit"):
                    res.setString(O2GRequestParamsEnum.OrderType, ("LE"));
                    res.setDouble(O2GRequestParamsEnum.Rate, parameters.Price);
                    break;
                case ("Stop"):
                    res.setString(O2GRequestParamsEnum.OrderType, ("SE"));
                    res.setDouble(O2GRequestParamsEnum.Rate, parameters.TriggerPrice);
                    break;
                case ("TrailingStop"):
                    res.setString(O2GRequestParamsEnum.OrderType, ("SE"));
                    res.setDouble(O2GRequestParamsEnum.Rate, parameters.TrailOffset);
                    res.setInt(O2GRequestParamsEnum.PegTypeStop, 1);
                    break;
                default:
                    throw new Exception(("Unknow order type!"));
            }
            return res;
        }

        /// <summary>
        /// Fills a platform order from an O2G order row, both for the initial order list and for
        /// every order update. Several row type codes map onto each of AtMarket, StopLimit and
        /// Stop. An unknown type, time in force, side or status throws, which OnTablesUpdates logs
        /// per row and GetPendingOrders lets escape.
        /// </summary>
        private void MapMessageOpenOrder(MessageOpenOrder result, O2GOrderRow order)
        {
            result.OrderId = order.OrderID;
            result.AccountId = order.AccountID;
            result.GroupId = order.ContingentOrderID;
            switch (order.Type)
            {
                case "C":
                case "O":
                case ("OCO"):
                case ("OM"):
                    result.OrderTypeId = ("AtMarket");
                    break;
                case "L":
                case ("CL"):
                case ("OL"):
                case ("LE"):
                    result.OrderTypeId = ("StopLimit");
                    result.Price = order.Rate;
                    break;
                case "S":
                case ("SE"):
                    result.OrderTypeId = ("Stop");
                    result.TriggerPrice = order.Rate;
                    break;
                default:
                    throw new Exception(("Unknow order type."));
            }
            result.TimeInForce = order.TimeInForce switch
            {
                "FOK" => TimeInForce.FOK,
                "GTC" => TimeInForce.GoodTillCancel,
                "GTD" => TimeInForce.GoodTillDay,
                "IOC" => TimeInForce.IOC,
                "DAY" => TimeInForce.Day,
                _ => throw new Exception(("Unknow time in force."))
            };
            result.ExpirationTime = order.ExpireDate;
            result.Side = order.BuySell switch
            {
                ("B") => Side.Buy,
                ("S") => Side.Sell,
                _ => throw new Exception(("Unknow order side.")),
            };
            result.AverageFillPrice = order.ExecutionRate;
            // Amounts become lots by dividing by the base unit for the order's symbol and account.
            // If either is missing from the cache the divisor stays 1 and the raw amount is used;
            // for example, OriginAmount 5000 with a base unit of 1000 gives TotalQuantity 5.
            var asset = 1;
            if (offers.TryGetValue(result.SymbolId, out var offerRow) && accounts.TryGetValue(result.AccountId, out var account))
            {
                asset = loginRules.getTradingSettingsProvider().getBaseUnitSize(offerRow.Instrument, account);
            }
            result.TotalQuantity = order.OriginAmount / asset;
            result.FilledQuantity = order.FilledAmount / asset;
            // The raw status letter is kept in OriginalStatus, while the mapped status folds W, P,
            // I, Q, U and E into Opened and S, C and T into Cancelled.
            result.OriginalStatus = order.Status;
            result.Status = order.Status switch
            {
                "W" => OrderStatus.Opened,
                "P" => OrderStatus.Opened,
                "I" => OrderStatus.Opened,
                "Q" => OrderStatus.Opened,
                "U" => OrderStatus.Opened,
                "E" => OrderStatus.Opened,
                "S" => OrderStatus.Cancelled,
                "C" => OrderStatus.Cancelled,
                "R" => OrderStatus.Refused,
                "T" => OrderStatus.Cancelled,
                "F" => OrderStatus.Filled,
                _ => throw new Exception(("Unknow order state.")),
            };
            result.LastUpdateTime = order.StatusTime;
            result.Comment = order.RequestTXT;
        }

        /// <summary>
        /// Converts a trade row into an open position, with the base unit taken for the first
        /// cached account; Amount 3000 with a base unit of 1000 gives Quantity 3. It throws when
        /// the offer is not cached or no account is cached.
        /// </summary>
        private MessageOpenPosition CreateMessageOpenPosition(O2GTradeRow position)
        {
            if (!offers.TryGetValue(position.OfferID, out var offerRow))
            {
                throw new Exception(("Failed to find offer for symbol."));
            }
            var account = accounts.Values.FirstOrDefault();
            if (account == null)
            {
                throw new Exception(("No accounts!"));
            }
            var tradingSettingProvider = loginRules.getTradingSettingsProvider();
            if (tradingSettingProvider == null)
            {
                throw new Exception(("Failed to get trading settings provider."));
            }
            var baseUnitSize = tradingSettingProvider.getBaseUnitSize(offerRow.Instrument, account);
            var messageOpenPosition = new MessageOpenPosition(position.OfferID)
            {
                PositionId = position.TradeID,
                AccountId = position.AccountID,
                Quantity = position.Amount / baseUnitSize,
                OpenPrice = position.OpenRate,
                Side = position.BuySell switch
                {
                    ("B") => Side.Buy,
                    ("S") => Side.Sell,
                    _ => throw new Exception(("Unknow order side.")),
                },
                OpenOrderId = position.OpenOrderID,
                OpenTime = position.OpenTime,
                Comment = position.OpenOrderRequestTXT,
            };
            return messageOpenPosition;
        }

        /// <summary>
        /// Lets the platform store trades locally and load them from the current trading date.
        /// </summary>
        public override TradesHistoryMetadata GetTradesMetadata()
        {
            return new TradesHistoryMetadata()
            {
                AllowLocalStorage = true,
                LoadTradesFromCurrentTradingDate = true
            };
        }

        /// <summary>
        /// Reads the ClosedTrades table and splits each closed trade into an open leg and a close
        /// leg, each kept only when its own time lies inside [From, To], both ends inclusive. Both
        /// leg IDs come from CloseOrderID with an O or C suffix, so one closed trade yields two
        /// distinct trade IDs.
        /// </summary>
        public override IList<MessageTrade> GetTrades(TradesHistoryRequestParameters parameters)
        {
            O2GResponse response;
            if (loginRules.isTableLoadedByDefault(O2GTableType.ClosedTrades))
            {
                response = loginRules.getTableRefreshResponse(O2GTableType.ClosedTrades);
            }
            else
            {
                var refreshTaskCompletion = new TaskCompletionSource<O2GResponse>();
                parameters.CancellationToken.Register(() => refreshTaskCompletion.TrySetCanceled());
                var requestFactory = session.getRequestFactory();
                if (requestFactory == null)
                {
                    throw new Exception(("Failed to get request factory!"));
                }
                var request = requestFactory.createRefreshTableRequest(O2GTableType.ClosedTrades);
                pendingRequests[request.RequestID] = refreshTaskCompletion;
                session.sendRequest(request);
                response = refreshTaskCompletion.Task.Result;
            }
            if (response == null)
            {
                throw new Exception(("Failed at getting trades response!"));
            }
            var readerFactory = session.getResponseReaderFactory();
            if (readerFactory == null)
            {
                throw new Exception(("Failed to get response reader factory."));
            }
            var tradesReader = readerFactory.createClosedTradesTableReader(response);
            var list = new List<MessageTrade>();
            for (var i = 0; i < tradesReader.Count; ++i)
            {
                var trade = tradesReader.getRow(i);
                if ((parameters.From <= trade.OpenTime) && (parameters.To >= trade.OpenTime))
                {
                    list.Add(new MessageTrade
                    {
                        AccountId = trade.AccountID,
                        SymbolId = trade.OfferID,
                        TradeId = trade.CloseOrderID + ("O"),
                        PositionId = trade.TradeIDOrigin,
                        OrderId = trade.OpenOrderID,
                        Price = trade.OpenRate,
                        Quantity = trade.Amount,
                        Side = trade.BuySell == ("B") ? Side.Buy : Side.Sell,
                        DateTime = trade.OpenTime,
                        Comment = trade.OpenOrderRequestTXT,
                        PositionImpactType = PositionImpactType.Open,
                    });
                }
                // The close leg takes the side opposite to the trade and carries PnL in the
                // ASSET_ID asset; NetPnl is GrossPL plus Commission, so 120 and -5 give 115.
                if ((parameters.From <= trade.CloseTime) && (parameters.To >= trade.CloseTime))
                {
                    list.Add(new MessageTrade
                    {
                        AccountId = trade.AccountID,
                        SymbolId = trade.OfferID,
                        TradeId = trade.CloseOrderID + ("C"),
                        PositionId = trade.TradeIDRemain,
                        OrderId = trade.CloseOrderID,
                        Price = trade.CloseRate,
                        Quantity = trade.Amount,
                        Side = trade.BuySell == ("B") ? Side.Sell : Side.Buy,
                        DateTime = trade.CloseTime,
                        Comment = trade.CloseOrderRequestTXT,
                        PositionImpactType = PositionImpactType.Close,
                        GrossPnl = new PnLItem() { Value = trade.GrossPL, AssetID = settings.GetProperty(("ASSET_ID"), string.Empty) },
                        Fee = new PnLItem() { Value = trade.Commission, AssetID = settings.GetProperty(("ASSET_ID"), string.Empty) },
                        NetPnl = new PnLItem() { Value = trade.GrossPL + trade.Commission, AssetID = settings.GetProperty(("ASSET_ID"), string.Empty) },
                    });
                }
            }
            return list;
        }

        /// <summary>
        /// Pushes an asset whose minimum change is 10 to the power of minus ASSET_DIGITS (read with
        /// 0 as the second argument): 2 digits give 0.01 and 0 digits give 1. An empty or null ID
        /// pushes nothing.
        /// </summary>
        private void MakeAsset(string assetId)
        {
            if (string.IsNullOrEmpty(assetId))
            {
                return;
            }
            var count = settings.GetProperty(("ASSET_DIGITS"), 0);
            var messageAsset = new MessageAsset() { Id = assetId, Name = assetId, MinimumChange = Math.Pow(10, -count) };
            PushMessage(messageAsset);
        }

        /// <summary>
        /// Faults loginCompletion with the error text, which the wait in Connect rethrows inside an
        /// AggregateException.
        /// </summary>
        private void OnLoginFailed(object sender, LoginFailedEventArgs e)
        {
            loginCompletion.SetException(new Exception(e.Error));
        }

        /// <summary>
        /// Only the Connected status completes the login wait; every other status, later
        /// disconnects included, is ignored here.
        /// </summary>
        private void OnSessionStatusChanged(object sender, SessionStatusEventArgs e)
        {
            if (e.SessionStatus == O2GSessionStatusCode.Connected)
            {
                loginCompletion.SetResult();
            }
        }

        /// <summary>
        /// Dispatches each updated row according to its table. Each row has its own try/catch, so a
        /// row that fails to map is logged and the rest of the batch still runs, and continue skips
        /// rows the reader could not produce.
        /// </summary>
        private void OnTablesUpdates(object sender, TablesUpdatesEventArgs e)
        {
            var reader = session.getResponseReaderFactory().createTablesUpdatesReader(e.Response);
            if(reader == null)
                return;
            for (var i = 0; i < reader.Count; ++i)
            {
                try
                {
                    var updateType = reader.getUpdateTable(i);
                    switch(updateType)
                    {
                        case O2GTableType.Offers:
                            {
                                var offerRow = reader.getOfferRow(i);
                                if (offerRow == null)
                                {
                                    continue;
                                }
                                // Quote subscribers get a Quote with bid and ask (sizes NaN) and a
                                // DayBar carrying the row's high and low.
                                if (quoteSubscriptions.Contains(offerRow.OfferID))
                                {
                                    PushMessage(new Quote(offerRow.OfferID, offerRow.Bid, double.NaN, offerRow.Ask, double.NaN, offerRow.Time));
                                    PushMessage(new DayBar(offerRow.OfferID, offerRow.Time) { High = offerRow.High, Low = offerRow.Low });
                                }
                                if (domSubscriptions.Contains(offerRow.OfferID))
                                {
                                    // Level2 subscribers get a one-level book: a single bid and a
                                    // single ask taken from the same offer row.
                                    var domQuote = new DOMQuote(offerRow.OfferID, offerRow.Time);
                                    domQuote.Bids = new List<Level2Quote> { new Level2Quote(QuotePriceType.Bid, offerRow.OfferID, ("bid"), offerRow.Bid, double.NaN, offerRow.Time) };
                                    domQuote.Asks = new List<Level2Quote> { new Level2Quote(QuotePriceType.Ask, offerRow.OfferID, ("ask"), offerRow.Ask, double.NaN, offerRow.Time) };
                                    PushMessage(domQuote);
                                }
                                break;
                            }
                        case O2GTableType.Accounts:
                            {
                                var accountRow = reader.getAccountRow(i);
                                if (accountRow == null)
                                {
                                    continue;
                                }
                                // An updated account replaces the cached row, so later lookups use
                                // current values, and the refreshed account message is pushed.
                                accounts[accountRow.AccountID] = accountRow;
                                PushMessage(CreateMessageAccount(accountRow));
                                break;
                            }
                        case O2GTableType.Orders:
                            {
                                var orderRow = reader.getOrderRow(i);
                                if (orderRow == null)
                                {
                                    continue;
                                }
                                var updateTypeForMessage = reader.getUpdateType(i);
                                switch(updateTypeForMessage)
                                {
                                    // Inserts and updates push the current order plus an order
                                    // history entry. A Delete pushes MessageCloseOrder plus a
                                    // history entry mapped from the final row, so the history
                                    // records the order's last status.
                                    case O2GTableUpdateType.Insert:
                                    case O2GTableUpdateType.Update:
                                        var messageOpenOrder = new MessageOpenOrder(orderRow.OfferID);
                                        MapMessageOpenOrder(messageOpenOrder, orderRow);
                                        PushMessage(messageOpenOrder);
                                        var messageOrderHistory = new MessageOrderHistory(messageOpenOrder);
                                        PushMessage(messageOrderHistory);
                                        break;
                                    case O2GTableUpdateType.Delete:
                                        PushMessage(new MessageCloseOrder()
                                        {
                                            OrderId = orderRow.OrderID,
                                        });
                                        var messageOrderHistoryWhenClose = new MessageOrderHistory(orderRow.OfferID);
                                        MapMessageOpenOrder(messageOrderHistoryWhenClose, orderRow);
                                        PushMessage(messageOrderHistoryWhenClose);
                                        break;
                                }
                                break;
                            }
                        case O2GTableType.Trades:
                            {
                                var tradeRow = reader.getTradeRow(i);
                                if (tradeRow == null)
                                {
                                    continue;
                                }
                                var updateTypeForMessage = reader.getUpdateType(i);
                                switch (updateTypeForMessage)
                                {
                                    case O2GTableUpdateType.Insert:
                                    case O2GTableUpdateType.Update:
                                        // Inserted or updated trades refresh the cache that
                                        // CalculatePnL reads before the position is pushed; a
                                        // Delete pushes only the close message.
                                        trades[tradeRow.TradeID] = tradeRow;
                                        PushMessage(CreateMessageOpenPosition(tradeRow));
                                        break;
                                    case O2GTableUpdateType.Delete:
                                        PushMessage(new MessageClosePosition()
                                        {
                                            PositionId = tradeRow.TradeID,
                                        });
                                        break;
                                }
                                break;
                            }
                        case O2GTableType.Messages:
                            {
                                var row = reader.getMessageRow(i);
                                if (row == null)
                                {
                                    continue;
                                }
                                // Server messages are shown as info deal tickets carrying their
                                // subject and text.
                                PushMessage(MessageDealTicket.CreateInfoDealTicket(row.Subject, row.Text));
                                break;
                            }
                    }

                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex);
                }
            }
        }

        /// <summary>
        /// Faults the waiter of the failed request so its blocked caller throws. IDs that are not
        /// registered, such as subscription status requests, are ignored.
        /// </summary>
        private void OnRequestFailed(object sender, RequestFailedEventArgs e)
        {
            if (!pendingRequests.TryGetValue(e.RequestID, out var value))
            {
                return;
            }
            value.SetException(new Exception(e.Error));
        }

        /// <summary>
        /// TrySetResult leaves a waiter that was already cancelled through its token as it is,
        /// instead of throwing.
        /// </summary>
        private void OnRequestCompleted(object sender, RequestCompletedEventArgs e)
        {
            if (!pendingRequests.TryGetValue(e.RequestID, out var value))
            {
                return;
            }
            value.TrySetResult(e.Response);
        }
    }
}
