/*
 * Connects the trading platform to a broker's REST and streaming services. Connect builds an
 * authenticated HttpClient, GetAccounts and GetSymbols then fill the account and instrument
 * dictionaries, and OnConnected opens one price stream, one transaction stream per account and a
 * background loop that refreshes account state every 500 ms. Snapshot methods (orders, positions,
 * trades, history, reports) call the Rest wrapper on demand and convert broker units to platform
 * lots by dividing by each instrument's MinimumTradeSize. Streamed prices feed quotes, depth, day
 * bars and trailing-stop triggers, while streamed transactions become order, position and trade
 * messages through shared caches of close orders, trailing orders and per-trade state.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.NetworkInformation;
using System.Net.Sockets;
using System.Threading;
using System.Threading.Tasks;

using Duende.IdentityModel.Client;

using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;

using IHistoryItem = TradingPlatform.BusinessLayer.IHistoryItem;
using PriceBucket = OandaV20Vendor.OandaAPIWrapper.DataTypes.PriceBucket;

namespace OandaV20Vendor
{
    using System.Diagnostics.CodeAnalysis;
    using System.Threading;
    using System.Threading.Tasks;

    using global::OandaV20Vendor.OandaAPIWrapper;
    using global::OandaV20Vendor.OandaAPIWrapper.DataTypes;
    using global::OandaV20Vendor.OandaAPIWrapper.DataTypes.Communications;
    using global::OandaV20Vendor.OandaAPIWrapper.StreamSessions;

    using TradingPlatform.BusinessLayer.Integration;
    using TradingPlatform.BusinessLayer.Utils;

    /// <summary>
    /// Every cache below is instance state, and the methods that fill them must run before the
    /// methods that read them: GetSymbols and OnConnected both take the first entry of
    /// accountsSummaryOanda, which only GetAccounts fills, and OnConnected streams exactly the
    /// instruments that GetSymbols stored.
    /// </summary>
    public sealed class OandaV20Vendor : Vendor
    {
        /// <summary>
        /// Group caption shared by every trading-info row that GetSymbols attaches to a symbol, so
        /// tick size, trailing-stop distances and commission rows are shown together and ordered by
        /// their SortIndex.
        /// </summary>
        private const string TRADING_INFO_GROUP = "#20.Trading info";
        /// <summary>
        /// Used as the vendor name in the metadata and passed twice more to
        /// CreateDefaultConnectionInfo, so the default connection carries the same text.
        /// </summary>
        private const string VENDOR_NAME = "Oanda"; // OandaV20Vendor
        /// <summary>
        /// Item name shared by GetVendorMetaData, which declares the password field under
        /// ConnectionGroup, and Connect, which reads it back by that path; if the two differ,
        /// Connect finds no item and fails with an empty-token error.
        /// </summary>
        private const string LOGIN_PARAMETER_ACCESS_TOKEN = "Access Token";

        /// <summary>
        /// Item name of the boolean smoothing setting; the visible label comes from the localized
        /// Text in GetVendorMetaData, and Connect reads the value by this name under
        /// AdditionalParametersGroup.
        /// </summary>
        private const string SMOOTH_HISTORY_SETTING_NAME = "SMOTH_HISTORY_SETTING_NAME";

        #region Capture variables. Vendor-Specific Variables.

        /// <summary>
        /// Set in Connect from the chosen environment and token; its RestUri and AccessToken
        /// configure the HttpClient, its PingHost is the target of Ping, and it is passed to every
        /// stream session in OnConnected.
        /// </summary>
        private Credentials currentCredantials;

        // all accounts I have access to
        private readonly ConcurrentDictionary<string, AccountSummaryOanda> accountsSummaryOanda;

        // instruments in Oanda format
        private readonly ConcurrentDictionary<string, InstrumentOanda> instruments;

        /// <summary>
        /// Bounds how many candle requests run at once; LoadHistory can start one task per history
        /// range, and each task blocks in GetHistory until a permit is free.
        /// </summary>
        private readonly SemaphoreSlim historyThreadSemaphore;

        // the parameters of the currently active Level 1 quote subscriptions
        private readonly HashSet<string> subscribedLevel1Instruments;

        // the parameters of the currently active Level 2 quote subscriptions
        private readonly HashSet<string> subscribedLevel2Instruments;

        // cache of quotes for finding changed prices
        private readonly ConcurrentDictionary<string, Price> lastQuoteCache;

        /// <summary>
        /// Holds one transaction stream per account; OnConnected adds them, Disconnect detaches,
        /// disposes and clears them, and Ping reports Disconnected as soon as any one of them is
        /// inactive.
        /// </summary>
        private readonly List<EventsSession> eventStreamingSessions;

        /// <summary>
        /// The single price stream for all instruments; it is null before OnConnected and again
        /// after Disconnect.
        /// </summary>
        private RatesSession rateStreamSession;

        // cache for trailing orders, updated on each quote
        private readonly ConcurrentDictionary<string, ConcurrentDictionary<string, MessageOpenOrder>>
            trailingStopOrders;

        /// <summary>
        /// Created last in OnConnected with LoadHistory and PushMessage as callbacks; ProcessQuote
        /// and RecalculateAll check it for null because prices and the loop can run before it is
        /// assigned.
        /// </summary>
        private DayBarMessageFromHistoryCreator dayBarMessageCreator;

        // used for financs calculations
        private readonly ConcurrentDictionary<string, CalculatedTradeState> currentPositionState;

        // cache for caching close order (SL / TP) used for Trade Close messages cotaining correct order type
        private readonly ConcurrentDictionary<string, ConcurrentDictionary<string, MessageOpenOrder>>
            closeOrdersCache;

        /// <summary>
        /// Copied from the smoothing setting in Connect and sent as the smooth flag of every candle
        /// request built in GetHistory.
        /// </summary>
        private bool smothedCandles;

        /// <summary>
        /// Created in Connect with the REST base address, a bearer token and a datetime-format
        /// header; every Rest call in this class passes this instance, and Disconnect disposes it
        /// and sets it to null.
        /// </summary>
        private HttpClient httpClient;
        /// <summary>
        /// Reused by every Ping call for the life of one connection; created in Connect and
        /// disposed in Disconnect.
        /// </summary>
        private Ping pingSender;

        /// <summary>
        /// Controls only the RecalculateAll loop; it is created in OnConnected and cancelled and
        /// disposed first in Disconnect, separately from the token the platform passes to
        /// OnConnected.
        /// </summary>
        private CancellationTokenSource recalculateAllCts;
        #endregion

        /// <summary>
        /// Creates empty containers only and makes no network call; Disconnect does not clear the
        /// account, instrument or cache dictionaries, so a later connection on the same instance
        /// adds to and overwrites what an earlier one stored.
        /// </summary>
        public OandaV20Vendor()
        {
            this.accountsSummaryOanda = new ConcurrentDictionary<string, AccountSummaryOanda>();
            this.instruments = new ConcurrentDictionary<string, InstrumentOanda>();

            // Ten permits: up to ten GetHistory calls can request candles at the same time, and an
            // eleventh waits until one of them releases its permit in its finally block.
            this.historyThreadSemaphore = new SemaphoreSlim(10);

            this.subscribedLevel1Instruments = new HashSet<string>();
            this.subscribedLevel2Instruments = new HashSet<string>();

            this.lastQuoteCache = new ConcurrentDictionary<string, Price>();
            this.trailingStopOrders = new ConcurrentDictionary<string, ConcurrentDictionary<string, MessageOpenOrder>>();
            this.currentPositionState = new ConcurrentDictionary<string, CalculatedTradeState>();
            this.closeOrdersCache = new ConcurrentDictionary<string, ConcurrentDictionary<string, MessageOpenOrder>>();
            this.eventStreamingSessions = new List<EventsSession>();
        }

        /// <summary>
        /// Static and hiding the base member with new. It describes one default connection and
        /// builds the settings form; the group and item names used here are the exact paths Connect
        /// reads back.
        /// </summary>
        public new static VendorMetaData GetVendorMetaData()
        {
            return new VendorMetaData
                       {
                           VendorName = VENDOR_NAME,
                           GetDefaultConnections = () => new List<ConnectionInfo>
                                                             {
                                                                 CreateDefaultConnectionInfo(
                                                                     typeof(OandaV20Vendor).Assembly, 
                                                                     VENDOR_NAME, 
                                                                     VENDOR_NAME, 
                                                                     "oanda.svg",
                                                                     showDemoAccountChoose: true,
                                                                     connectionState: ConnectionState.Prod,                                                  
                                                                     links: new List<ConnectionInfoLink>{new ConnectionInfoLink{Text = "Register demo account", URL = "https://www.oanda.com/register/#/sign-up/demo"}}                                                                 
                                                                )                                                                
                                                             },
                           GetConnectionParameters = () =>
                               {
                                   // ConnectionGroup holds the demo/real radio item, defaulting to
                                   // demo, and the access-token password field; Connect looks both
                                   // up by group and item name, so renaming either side leaves the
                                   // token unread or the environment on demo.
                                   var settings = new List<SettingItem>
                                                      {
                                                          new SettingItemGroup("ConnectionGroup", new List<SettingItem>()
                                                          {
                                                              new SettingItemRadioLocalized(CONNECTION, new SelectItem(CONNECTION_DEMO, CONNECTION_DEMO), 
                                                              new List<SelectItem>() { new SelectItem(CONNECTION_DEMO, CONNECTION_DEMO), new SelectItem(CONNECTION_REAL, CONNECTION_REAL)}),
                                                              new SettingItemPassword(LOGIN_PARAMETER_ACCESS_TOKEN, new PasswordHolder(string.Empty, true, "https://www.oanda.com/demo-account/profile/change_password"))
                                                          })
                                                      };                                 

                                   // A second group carries the smoothing switch, default false;
                                   // Connect reads it under AdditionalParametersGroup and only
                                   // applies it when the value is a bool.
                                   settings.Add(
                                       new SettingItemGroup("AdditionalParametersGroup", new List<SettingItem>
                                                   	    {
                                                   	    	    new SettingItemBoolean(SMOOTH_HISTORY_SETTING_NAME, false) { Text = loc.key("Smooth candlesticks") }
                                                   	    }));
                                   return settings;
                               }
                       };
        }

        /// <summary>
        /// Validates the settings and prepares the HTTP client without contacting the server; the
        /// first server request happens later in GetAccounts, so a wrong token surfaces there
        /// rather than here.
        /// </summary>
        public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
        {
            CheckLicenceMultiAssetVendor();
            
            // Fails before anything is created when the operating system reports no network
            // interface as available.
            if (!NetworkInterface.GetIsNetworkAvailable())
            {
                return ConnectionResult.CreateFail(loc._("Network unavailable"));
            }

            // Starting from an empty string makes a missing setting and an empty password end in
            // the same "Token is empty" failure below.
            var token = string.Empty;
            var tokenSetting = connectRequestParameters.ConnectionSettings.GetItemByPath("ConnectionGroup", LOGIN_PARAMETER_ACCESS_TOKEN);
            if (tokenSetting != null)
            {
                // The cast relies on the item holding a PasswordHolder, as declared by the
                // SettingItemPassword in GetVendorMetaData.
                token = ((PasswordHolder)tokenSetting.Value).Password;
            }

            if (string.IsNullOrEmpty(token))
            {
                return ConnectionResult.CreateFail(loc._("Token is empty"));
            }
            // Demo is the default: isProd becomes true only when the radio item holds a SelectItem
            // whose value is the string CONNECTION_REAL; a missing item or any other shape keeps
            // the practice environment.
            var isProd = false;
            var connectionTypeSetting = connectRequestParameters.ConnectionSettings.GetItemByPath("ConnectionGroup", CONNECTION);
            if (connectionTypeSetting != null)
            {
                if (connectionTypeSetting.Value is SelectItem selectItem)
                {
                    if (selectItem.Value is string str)
                    {
                        isProd = str == CONNECTION_REAL;
                    }
                }
            }

            // Only a bool value changes smothedCandles; a missing item or another type leaves the
            // field at whatever an earlier Connect on this instance set.
            var smootedSetting = connectRequestParameters.ConnectionSettings.GetItemByPath("AdditionalParametersGroup", SMOOTH_HISTORY_SETTING_NAME);
            if (smootedSetting != null)
            {
                switch (smootedSetting.Value)
                {
                    case bool b:
                        this.smothedCandles = b;
                        break;
                }
            }

            // Trade is used for the real choice and Practice for demo; the resulting credentials
            // supply the REST URI, access token and ping host used in the next lines and by later
            // sessions.
            this.currentCredantials = new Credentials(isProd ? EEnvironment.Trade : EEnvironment.Practice, token);

            // A fresh HttpClient is built on every Connect; Disconnect is the only place that
            // disposes it and clears the field.
            this.httpClient = new HttpClient { BaseAddress = new Uri(this.currentCredantials.RestUri) };
            this.httpClient.SetBearerToken(this.currentCredantials.AccessToken);
            // Asks the server to format returned timestamps as RFC3339 text for every request sent
            // through this client.
            this.httpClient.DefaultRequestHeaders.Add("Accept-Datetime-Format", "RFC3339");

            // The Ping object is created here so that Ping calls during the connection reuse one
            // instance.
            this.pingSender = new Ping();

            return ConnectionResult.CreateSuccess();
        }

        /// <summary>
        /// Tears down in dependency order: the account loop is told to stop first so it issues no
        /// further requests, then the streams and the day-bar creator go, and the HttpClient and
        /// Ping object, which those parts use, are disposed last.
        /// </summary>
        public override void Disconnect()
        {
            if (this.recalculateAllCts != null)
            {
                this.recalculateAllCts.Cancel();
                this.recalculateAllCts.Dispose();
                this.recalculateAllCts = null;
            }
            
            if (this.rateStreamSession != null)
            {
                // The handler is detached before Dispose so a callback raised while the stream
                // closes no longer reaches this vendor's caches.
                this.rateStreamSession.DataReceived -= this.RateSessionOnDataReceived;
                this.rateStreamSession.Dispose();
                this.rateStreamSession = null;
            }

            foreach (var eventStreamingSession in this.eventStreamingSessions)
            {
                eventStreamingSession.DataReceived -= this.TransactionSessionOnDataReceived;
                eventStreamingSession.Dispose();
            }

            // Clearing the list means a later OnConnected starts with only new sessions and Ping
            // no longer checks the disposed ones.
            this.eventStreamingSessions.Clear();

            // Disposed but not set to null; the next OnConnected replaces it with a new instance.
            this.dayBarMessageCreator?.Dispose();

            if (this.httpClient != null)
            {
                this.httpClient.Dispose();
                this.httpClient = null;
            }
            if (this.pingSender != null)
            {
                this.pingSender.Dispose();
                this.pingSender = null;
            }
        }

        /// <summary>
        /// Reports Disconnected as soon as the price stream or any transaction stream is inactive;
        /// otherwise it measures latency with an ICMP echo to the credentials' ping host and falls
        /// back to the base implementation when the echo fails or throws.
        /// </summary>
        public override PingResult Ping()
        {
            // Relies on OnConnected having created the rate stream before the platform starts
            // pinging.
            if (!this.rateStreamSession.SessionIsActive)
            {
                return PingResult.Disconnected();
            }

            foreach (var eventStreamingSession in this.eventStreamingSessions)
            {
                if (!eventStreamingSession.SessionIsActive)
                {
                    return PingResult.Disconnected();
                }
            }

            try
            {
                // Send is synchronous and blocks the calling thread until a reply arrives or the
                // default timeout passes.
                var msg = this.pingSender.Send(this.currentCredantials.PingHost);
                if (msg == null || msg.Status != IPStatus.Success)
                {
                    return base.Ping();
                }
                // RoundtripTime is in milliseconds, so a reply of 42 becomes a PingTime of
                // 00:00:00.042.
                return new PingResult
                {
                    State = PingEnum.Connected,
                    PingTime = TimeSpan.FromMilliseconds(msg.RoundtripTime),
                };
            }
            catch (Exception e)
            {
                // Exceptions from the ICMP call are logged and do not mark the connection down;
                // the base result is returned instead.
                Core.Instance.Loggers.Log(e);
                return base.Ping();
            }
        }

        /// <summary>
        /// Starts the live parts of the connection. It needs both dictionaries filled: the price
        /// stream is opened with the first account's id and all cached instruments, and First
        /// throws InvalidOperationException on an empty collection.
        /// </summary>
        public override void OnConnected(CancellationToken token)
        {
            // ServerTimeOffset in milliseconds; a positive value is worded as the local clock
            // being behind. For example, 150000 ms exceeds the 120000 ms limit and produces the
            // text 00:02:30 behind.
            var timeSyncInMs = Core.Instance.TimeUtils.ServerTimeOffset.TotalMilliseconds;
            if (Math.Abs(timeSyncInMs) > TimeSpan.FromMinutes(2).TotalMilliseconds)
            {
                string warning = "Warning";
                this.PushMessage(MessageDealTicket.CreateInfoDealTicket(warning, $"Your clock is {TimeSpan.FromMilliseconds(Math.Abs(timeSyncInMs))} {(timeSyncInMs > 0 ? "behind" : "ahead")}. Please synchronize your time so application could work properly."));
            }

            // Cancellation is checked between steps so an aborted connect starts no further
            // sessions; sessions already started are stored in the fields, where Disconnect can
            // dispose them.
            token.ThrowIfCancellationRequested();
            // One price stream carries every instrument GetSymbols cached; instruments added to
            // the dictionary later are not added to this stream.
            this.rateStreamSession =
                new RatesSession(this.currentCredantials, this.accountsSummaryOanda.Values.First().Id,
                                 this.instruments.Values.ToList());
            this.rateStreamSession.DataReceived += this.RateSessionOnDataReceived;
            // The handler is attached before StartSession so the first prices delivered by the
            // stream reach RateSessionOnDataReceived.
            this.rateStreamSession.StartSession(this.currentCredantials);
            
            foreach (var accountInfo in this.accountsSummaryOanda.Values)
            {
                token.ThrowIfCancellationRequested();
                
                // Each account gets its own transaction stream, all sharing one handler; the
                // handler tells accounts apart by the AccountID inside each transaction.
                var eventsSession = new EventsSession(this.currentCredantials, accountInfo.Id);
                eventsSession.DataReceived += this.TransactionSessionOnDataReceived;
                eventsSession.StartSession(this.currentCredantials);
                this.eventStreamingSessions.Add(eventsSession);
            }

            token.ThrowIfCancellationRequested();
            // A separate token source governs the loop because it must outlive OnConnected; the
            // connect token passed to StartNew only prevents the task from starting if the connect
            // is already cancelled.
            this.recalculateAllCts = new CancellationTokenSource();
            var rToken = this.recalculateAllCts.Token;
            // LongRunning asks the scheduler for a dedicated thread, suited to a loop that blocks
            // on a delay for the whole connection.
            Task.Factory.StartNew(() => this.RecalculateAll(rToken), 
                                          token, 
                                          TaskCreationOptions.LongRunning, 
                                          TaskScheduler.Default);
            token.ThrowIfCancellationRequested();

            // Until this line runs, ProcessQuote and the loop see null and skip day-bar work;
            // Initialize is called only after both callbacks are set.
            this.dayBarMessageCreator = new DayBarMessageFromHistoryCreator() { LoadHistory = this.LoadHistory, PushMessage = this.PushMessage };
            this.dayBarMessageCreator.Initialize();
        }

        [SuppressMessage("ReSharper", "StringLiteralTypo")]
        public override IList<MessageAccount> GetAccounts(CancellationToken token)
        {
            List<MessageAccount> result = new List<MessageAccount>();

            AccountsResponce accounts;
            try
            {
                // Errors from the list call are unwrapped: a DNS failure becomes an exception with
                // a fixed server-unreachable message, and any other failure is rethrown as its
                // inner exception when it has one, so the platform sees the underlying cause.
                accounts = Rest.GetAccountList(this.httpClient, user: null, cancellationToken: token);
            }
            catch (WebException wEx)
            {
                if (wEx.Status == WebExceptionStatus.NameResolutionFailure)
                {
                    throw new Exception("Oanda server does not response");
                }

                throw wEx.InnerException ?? wEx;
            }
            catch (Exception ex)
            {
                throw ex.InnerException ?? ex;
            }

            // An empty or missing list is raised as an error rather than returning no accounts,
            // because every later step needs at least one stored account.
            if (accounts.Accounts == null || !accounts.Accounts.Any())
            {
                throw new Exception("The Oanda v20 only has access to the v20 accounts. Please, contact customer service to setup a sub-account that can be used with this platform.");
            }

            foreach (var account in accounts.Accounts)
            {
                // Cancellation stops fetching further summaries but still returns the accounts
                // gathered so far.
                if (token.IsCancellationRequested)
                {
                    break;
                }

                try
                {
                    // A failure on one account is logged and that account left out, so one bad
                    // account does not hide the others.
                    var accountDetails = Rest.GetAccountSummary(this.httpClient, account.Id, token);
                    if (accountDetails == null)
                    {
                        continue;
                    }

                    if (accountDetails.Account == null)
                    {
                        continue;
                    }

                    // Stored under the summary's own id, the same key TimerUpdateAccounts later
                    // overwrites with fresher summaries.
                    this.accountsSummaryOanda[accountDetails.Account.Id] = accountDetails.Account;
                    this.AddAsset(accountDetails.Account.Currency);

                    // Hedging accounts map to Gross netting, where each trade stays a separate
                    // position; accounts without hedging map to Net.
                    var accountInfo = new MessageAccount
                    {
                        AccountId = accountDetails.Account.Id,
                        AccountName = accountDetails.Account.Name,
                        Balance = accountDetails.Account.Balance,
                        AssetId = accountDetails.Account.Currency,
                        NettingType =
                            accountDetails.Account.AllowHedging
                                ? NettingType.Gross
                                : NettingType.Net
                    };

                    // Passes null for the state because no account-changes response exists yet;
                    // TimerUpdateAccounts calls the same helper with the state it fetches.
                    OandaV20Utils.FillAccountAditionalInfo(accountInfo, null, accountDetails.Account);
                    result.Add(accountInfo);
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex);
                }
            }

            return result;
        }

        /// <summary>
        /// Fixed capabilities: no changing an order to market, no reversing a position, trailing
        /// stop losses allowed, and place-order results carry an order id, which PlaceOrder fills
        /// with the create transaction id.
        /// </summary>
        public override IList<MessageRule> GetRules(CancellationToken token)
        {
            return new List<MessageRule>
                       {
                           new MessageRule {Name = "Allow change to market", Value = false},
                           new MessageRule {Name = "Allow reverse position", Value = false},
                           new MessageRule {Name = "Allow SL Trailing", Value = true},
                           new MessageRule {Name = "PLACE_ORDER_TRADING_OPERATION_HAS_ORDER_ID", Value = true}
                       };
        }

        /// <summary>
        /// Pushes an asset with a 0.01 minimum change for any non-empty currency code; there is no
        /// de-duplication, so GetSymbols pushes the same code again for every symbol quoted in it.
        /// </summary>
        private void AddAsset(string currency)
        {
            if (string.IsNullOrEmpty(currency))
            {
                return;
            }
            
            this.PushMessage(new MessageAsset
                                 {
                                     Id = currency,
                                     Name = currency,
                                     IsoCode = currency,
                                     MinimumChange = 0.01
                                 });
        }

        /// <summary>
        /// Loads all instruments for the first stored account, caches each by Id in instruments,
        /// which every other method uses for lookups, and returns one MessageSymbol per instrument
        /// with quantities measured in lots of MinimumTradeSize units.
        /// </summary>
        public override IList<MessageSymbol> GetSymbols(CancellationToken token)
        {
            InstrumentsResponce instrumentsResponce = Rest.GetAllInstruments(httpClient, this.accountsSummaryOanda.Values.First().Id, null, cancellationToken: token);
            if (instrumentsResponce.Instruments == null && !instrumentsResponce.Instruments.Any())
            {
                throw new Exception("No any symbols available to load");
            }

            var instruments = instrumentsResponce.Instruments;
            // EUR_USD, when present, is moved to index 0 so it becomes the first symbol returned;
            // the other instruments keep the server's order.
            var eurUsd = instruments.FirstOrDefault(ins => ins.Id == "EUR_USD");
            if (eurUsd != null)
            {
                instruments.Remove(eurUsd);
                instruments.Insert(0, eurUsd);
            }

            var result = new List<MessageSymbol>();
            foreach (var instrumentOanda in instruments)
            {
                // Names are upper-cased before use; the GroupId patterns below are all upper case
                // and match only after this step.
                instrumentOanda.Name = instrumentOanda.Name.ToUpper();

                // A later load overwrites entries with the same Id; instruments that no longer
                // arrive are not removed from the dictionary.
                this.instruments[instrumentOanda.Id] = instrumentOanda;
                // Currency and metal instruments become Forex, all others Index, and GroupId
                // follows the name, matching the ids from GetSymbolGroups or null when unlisted.
                // Sizes are in lots of MinimumTradeSize units: with MinimumTradeSize 1 and
                // MaximumOrderUnits 100000000, MinLot and LotStep are 1 unit and MaxLot is
                // 100000000 lots.
                var symbol = new MessageSymbol(instrumentOanda.Id)
                                 {
                                     Name = instrumentOanda.Name,
                                     SymbolType = (OandaV20Utils.GetEnumValue(instrumentOanda.InstrumentType) == InstrumentType.CURRENCY ||
                                     OandaV20Utils.GetEnumValue(instrumentOanda.InstrumentType) == InstrumentType.METAL)
                                                      ? SymbolType.Forex
                                                      : SymbolType.Index,
                                     Description = SymbolDefaultDescriptions.GetDefaultDescription(instrumentOanda.Name),
                                     GroupId = instrumentOanda.Name switch
                                     {
                                         "US SPX 500" 
                                         or "US WALL ST 30" 
                                         or "US NAS 100" 
                                         or "US RUSS 2000" 
                                         or "GERMANY 30" 
                                         or "FRANCE 40" 
                                         or "EUROPE 50" 
                                         or "UK 100" 
                                         or "CHINA A50" 
                                         or "JAPAN 225" 
                                         or "JAPAN 225 (JPY)" 
                                         or "HONG KONG 33" 
                                         or "CHINA H SHARES" 
                                         or "AUSTRALIA 200" 
                                         or "SINGAPORE 30" 
                                         or "TAIWAN INDEX" 
                                         or "INDIA 50" 
                                         or "NETHERLANDS 25" 
                                         or "SPAIN 35" 
                                         or "SWITZERLAND 20" => "0",
                                         "WEST TEXAS OIL" 
                                         or "BRENT CRUDE OIL" 
                                         or "NATURAL GAS" 
                                         or "SOYBEANS" 
                                         or "WHEAT" 
                                         or "CORN" 
                                         or "SUGAR" => "1",
                                         "BUND" 
                                         or "UK 10Y GILT" 
                                         or "US 10Y T-NOTE" 
                                         or "US 2Y T-NOTE" 
                                         or "US 5Y T-NOTE" 
                                         or "US T-BOND" => "2",
                                         "GOLD" 
                                         or "GOLD/AUD" 
                                         or "GOLD/CAD" 
                                         or "GOLD/CHF" 
                                         or "GOLD/EUR" 
                                         or "GOLD/GBP" 
                                         or "GOLD/HKD" 
                                         or "GOLD/JPY" 
                                         or "GOLD/NZD" 
                                         or "GOLD/SGD" 
                                         or "GOLD/SILVER" 
                                         or "SILVER" 
                                         or "SILVER/AUD" 
                                         or "SILVER/CAD" 
                                         or "SILVER/CHF" 
                                         or "SILVER/EUR" 
                                         or "SILVER/GBP" 
                                         or "SILVER/HKD" 
                                         or "SILVER/JPY" 
                                         or "SILVER/NZD" 
                                         or "SILVER/SGD" 
                                         or "PLATINUM" 
                                         or "COPPER" 
                                         or "PALLADIUM" => "3",
                                         _ => null
                                     },
                                     VariableTickList = new List<VariableTick> { new VariableTick(instrumentOanda.TickSize, 1) },
                                     QuotingType = SymbolQuotingType.Simple,
                                     LotSize = instrumentOanda.MinimumTradeSize,
                                     LotStep = 1,
                                     MaxLot = instrumentOanda.MaximumOrderUnits / instrumentOanda.MinimumTradeSize,
                                     MinLot = 1,
                                     VolumeType = SymbolVolumeType.Shares,
                                     DeltaCalculationType = DeltaCalculationType.Unit
                                 };

                // With LotStep fixed at 1, the notional step equals LotSize, which is one lot of
                // MinimumTradeSize units.
                symbol.NotionalValueStep = symbol.LotStep * symbol.LotSize;

                // Ids of the form BASE_QUOTE give the assets: for UK100_GBP, GBP becomes the
                // quoting asset and, when the symbol type is Index, UK100 also becomes the product
                // asset; a Forex pair only gets its quoting asset. Ids that do not split into
                // exactly two parts with a non-empty first part are quoted in USD.
                var split = instrumentOanda.Id.Split('_');
                if(split.Length == 2 && split[0].Length >0)
                {
                    var productCurrency = split[0];
                    var quotingCurrency = split[1];
                    AddAsset(quotingCurrency);
                    symbol.QuotingCurrencyAssetID = quotingCurrency;
                    if (symbol.SymbolType == SymbolType.Index)
                    {
                        AddAsset(productCurrency);
                        symbol.ProductAssetId = productCurrency;
                    }
                }
                else
                {
                    var dollar = "USD";
                    AddAsset(dollar);
                    symbol.QuotingCurrencyAssetID = dollar;
                }

                // The tick size is stored as text formatted with up to nine decimals and no
                // trailing zeros, so 0.00001 shows as 0.00001 where the default double formatting
                // would print 1E-05; the trailing distances are stored as numbers.
                symbol.SymbolAdditionalInfo = new List<AdditionalInfoItem>
                {
                    new AdditionalInfoItem
                    {
                        GroupInfo = TRADING_INFO_GROUP,
                        SortIndex = 50,
                        Id = "Tick size",
                        NameKey = loc.key("Tick size"),
                        ToolTipKey = loc.key("Tick size"),
                        DataType = ComparingType.String,
                        Value = instrumentOanda.TickSize.ToString("0.#########"),
                        Hidden = false
                    },
                    new AdditionalInfoItem
                        {
                            GroupInfo = TRADING_INFO_GROUP, 
                            SortIndex = 51,
                            Id = "Max. tr.stop distance",
                            NameKey = loc.key("Max. tr.stop distance"),
                            ToolTipKey = loc.key("Max. tr.stop distance"),
                            DataType = ComparingType.Double,
                            Value = instrumentOanda.MaximumTrailingStopDistance,
                            Hidden = false
                        },
                    new AdditionalInfoItem
                        {
                            GroupInfo = TRADING_INFO_GROUP, 
                            SortIndex = 52,
                            Id = "Min. tr.stop distance", 
                            NameKey = loc.key("Min. tr.stop distance"),
                            ToolTipKey = loc.key("Min. tr.stop distance"),
                            DataType = ComparingType.Double,
                            Value = instrumentOanda.MinimumTrailingStopDistance,
                            Hidden = false
                        }
                };
                // Commission rows appear only when the instrument reports a commission; both share
                // SortIndex 60, and the tooltip of the first names the unit count the commission
                // applies to.
                if (instrumentOanda.Commission != null)
                {
                    symbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem
                                                        {
                                                            GroupInfo = TRADING_INFO_GROUP,
                                                            SortIndex = 60,
                                                            Id = "Commission",
                                                            NameKey = loc.key("Commission"),
                                                            ToolTipKey = string.Format(loc.key("Per {0}"), instrumentOanda.Commission.UnitsTraded),
                                                            DataType = ComparingType.Double,
                                                            Value = instrumentOanda.Commission.Commission,
                                                            Hidden = false
                                                        });
                    symbol.SymbolAdditionalInfo.Add(new AdditionalInfoItem
                                                        {
                                                            GroupInfo = TRADING_INFO_GROUP,
                                                            SortIndex = 60,
                                                            Id = "Minimum comission",
                                                            NameKey = loc.key("Minimum comission"),
                                                            ToolTipKey = loc.key("Minimum comission"),
                                                            DataType = ComparingType.Double,
                                                            Value = instrumentOanda.Commission.MinimumCommission,
                                                            Hidden = false
                                                        });
                }

                result.Add(symbol);
            }

            return result;
        }

        /// <summary>
        /// Advertises exactly the two symbol types that GetSymbols assigns.
        /// </summary>
        public override MessageSymbolTypes GetSymbolTypes(CancellationToken token)
        {
            return new MessageSymbolTypes
                       {
                           SymbolTypes = 
                               new List<SymbolType> { SymbolType.Index, SymbolType.Forex}
                       };
        }

        /// <summary>
        /// The ids 0 to 3 must stay equal to the GroupId strings assigned in GetSymbols, or symbols
        /// fall outside every group.
        /// </summary>
        public override IList<MessageSymbolGroup> GetSymbolGroups(CancellationToken token)
        {
            return new List<MessageSymbolGroup>
            {
                new MessageSymbolGroup{Id = "0", GroupName = loc.key("Indices")},
                new MessageSymbolGroup{Id = "1", GroupName = loc.key("Commodities")},
                new MessageSymbolGroup{Id = "2", GroupName = loc.key("Bonds")},
                new MessageSymbolGroup{Id = "3", GroupName = loc.key("Metals")},
            };
        }

        /// <summary>
        /// Builds fixed trading-hour schedules. Each boundary is an exchange-local clock time added
        /// to today's date in that zone and converted to UTC, so the UTC times reflect whether
        /// daylight saving applies on the day this runs and shift only when the method is called
        /// again.
        /// </summary>
        public override IList<MessageSessionsContainer> GetSessions(CancellationToken token)
        {
            // Each zone takes its own current date, because near midnight UTC the local calendar
            // dates of different zones can differ.
            var usEasternTZ = TimeZoneInfo.FindSystemTimeZoneById("Eastern Standard Time");
            var dateUsEastern = TimeZoneInfo.ConvertTimeFromUtc(DateTime.UtcNow, usEasternTZ).Date;
            
            var usCentralTZ = TimeZoneInfo.FindSystemTimeZoneById("Central Standard Time");
            var dateUsCentral = TimeZoneInfo.ConvertTimeFromUtc(DateTime.UtcNow, usCentralTZ).Date;

            var singaporeTZ = TimeZoneInfo.FindSystemTimeZoneById("Singapore Standard Time");
            var dateSingapore = TimeZoneInfo.ConvertTimeFromUtc(DateTime.UtcNow, singaporeTZ).Date;

            var germanyTZ = TimeZoneInfo.FindSystemTimeZoneById("Central European Standard Time");
            var dateGermany = TimeZoneInfo.ConvertTimeFromUtc(DateTime.UtcNow, germanyTZ).Date;

            var chinaTZ = TimeZoneInfo.FindSystemTimeZoneById("China Standard Time");
            var dateChina = TimeZoneInfo.ConvertTimeFromUtc(DateTime.UtcNow, chinaTZ).Date;

            var ukTZ = TimeZoneInfo.FindSystemTimeZoneById("GMT Standard Time");
            var dateUk = TimeZoneInfo.ConvertTimeFromUtc(DateTime.UtcNow, ukTZ).Date;

            List<MessageSessionsContainer> result = new List<MessageSessionsContainer>
            {
                new MessageSessionsContainer
                {
                    // Forex opens at 17:05 and closes at 16:59 New York time; an end earlier than
                    // the start means the session runs past midnight. In winter (UTC-5) that is
                    // 22:05 to 21:59 UTC, in summer (UTC-4) 21:05 to 20:59 UTC.
                    Id = "forex",
                    Name = "Forex",
                    Description = "All FX Products trading hours",
                    SessionsSets = new[]
                    {
                        new SessionsSet
                        {
                            // Sunday to Thursday are the opening days; the session opened on
                            // Thursday closes on Friday afternoon.
                            Days =
                                new[]
                                {
                                    DayOfWeek.Sunday, DayOfWeek.Monday, DayOfWeek.Tuesday, DayOfWeek.Wednesday,
                                    DayOfWeek.Thursday
                                },
                            Sessions =
                                new[]
                                {
                                    new Session("Main",
                                                TimeZoneInfo.ConvertTimeToUtc(dateUsEastern + new TimeSpan(17,5,0), usEasternTZ).TimeOfDay, 
                                                TimeZoneInfo.ConvertTimeToUtc(dateUsEastern + new TimeSpan(16,59,0), usEasternTZ).TimeOfDay, SessionType.Main),
                                }
                        }
                    }
                },
                new MessageSessionsContainer
                {
                    Id = "NZD",
                    Name = "Forex NZD",
                    Description = "NZD FX Products trading hours",
                    SessionsSets = new[]
                    {
                        new SessionsSet
                        {
                            // Same days as Forex, but split into two spans with a short break:
                            // 17:05 to 06:59 and 07:05 to 16:59 New York time.
                            Days =
                                new[]
                                {
                                    DayOfWeek.Sunday, DayOfWeek.Monday, DayOfWeek.Tuesday, DayOfWeek.Wednesday,
                                    DayOfWeek.Thursday
                                },
                            Sessions =
                                new[]
                                {
                                    new Session("Main", 
                                                TimeZoneInfo.ConvertTimeToUtc(dateUsEastern + new TimeSpan(17,5,0), usEasternTZ).TimeOfDay, 
                                                TimeZoneInfo.ConvertTimeToUtc(dateUsEastern + new TimeSpan(6,59,0), usEasternTZ).TimeOfDay, SessionType.Main),
                                                new Session("Main", 
                                                TimeZoneInfo.ConvertTimeToUtc(dateUsEastern + new TimeSpan(7,5,0), usEasternTZ).TimeOfDay, 
                                                TimeZoneInfo.ConvertTimeToUtc(dateUsEastern + new TimeSpan(16,59,0), usEasternTZ).TimeOfDay, SessionType.Main),
                                }
                        }
                    }
                },
                new MessageSessionsContainer
                {
                    Id = "crypto",
                    Name = "Crypto",
                    Description = "Crypto Products trading hours",
                    SessionsSets = new[]
                    {
                        new SessionsSet
                        {
                            // Sunday to Wednesday sessions run 17:05 to 16:59 New York time; the
                            // separate Thursday set closes an hour earlier, at 15:59.
                            Days =
                                new[]
                                {
                                    DayOfWeek.Sunday, DayOfWeek.Monday, DayOfWeek.Tuesday, DayOfWeek.Wednesday
                                },
                            Sessions =
                                new[]
                                {
                                    new Session("Main",
                                                TimeZoneInfo.ConvertTimeToUtc(dateUsEastern + new TimeSpan(17,5,0), usEasternTZ).TimeOfDay,
                                                TimeZoneInfo.ConvertTimeToUtc(dateUsEastern + new TimeSpan(16,59,0), usEasternTZ).TimeOfDay, SessionType.Main),
                                }
                        },
                        new SessionsSet
                        {
                            Days = new[] {DayOfWeek.Thursday},
                            Sessions =
                                new[]
                                {
                                    new Session("Main",
                                                TimeZoneInfo.ConvertTimeToUtc(dateUsEastern + new TimeSpan(17,5,0), usEasternTZ).TimeOfDay,
                                                TimeZoneInfo.ConvertTimeToUtc(dateUsEastern + new TimeSpan(15,59,0), usEasternTZ).TimeOfDay, SessionType.Main),
                                }
                        },
                    }
                },
                new MessageSessionsContainer
                {
                    Id = "uniswap",
                    Name = "Uniswap",
                    Description = "Uniswap trading hours",
                    SessionsSets = new[]
                    {
                        new SessionsSet
                        {
                            // Same opening as Forex, Sunday to Thursday, but each session closes
                            // at 15:59 New York time.
                            Days =
                                new[]
                                {
                                    DayOfWeek.Sunday, DayOfWeek.Monday, DayOfWeek.Tuesday, DayOfWeek.Wednesday,
                                    DayOfWeek.Thursday
                                },
                            Sessions =
                                new[]
                                {
                                    new Session("Main",
                                                TimeZoneInfo.ConvertTimeToUtc(dateUsEastern + new TimeSpan(17,5,0), usEasternTZ).TimeOfDay,
                                                TimeZoneInfo.ConvertTimeToUtc(dateUsEastern + new TimeSpan(15,59,0), usEasternTZ).TimeOfDay, SessionType.Main),
                                }
                        }
                    }
                },
                new MessageSessionsContainer
                {
                    Id = "metals",
                    Name = "Metals CFDs",
                    Description = "Metals CFDs trading hours",
                    SessionsSets = new[]
                    {
                        new SessionsSet
                        {
                            // Opens at 18:05 New York time, an hour after Forex, and closes at
                            // 16:59.
                            Days =
                                new[]
                                {
                                    DayOfWeek.Sunday, DayOfWeek.Monday, DayOfWeek.Tuesday, DayOfWeek.Wednesday,
                                    DayOfWeek.Thursday
                                },
                            Sessions =
                                new[]
                                {
                                    new Session("Main",
                                                TimeZoneInfo.ConvertTimeToUtc(dateUsEastern + new TimeSpan(18,5,0), usEasternTZ).TimeOfDay,
                                                TimeZoneInfo.ConvertTimeToUtc(dateUsEastern + new TimeSpan(16,59,0), usEasternTZ).TimeOfDay, SessionType.Main),
                                }
                        }
                    }
                },
                new MessageSessionsContainer
                {
                    Id = "index_chicago",
                    Name = "Index Chicago",
                    Description = "Index Chicago trading hours",
                    SessionsSets = new[]
                    {
                        new SessionsSet
                        {
                            // Boundaries in US Central time: 17:01 to 15:59 the next day, Sunday
                            // to Thursday.
                            Days =
                                new[]
                                {
                                    DayOfWeek.Sunday, DayOfWeek.Monday, DayOfWeek.Tuesday, DayOfWeek.Wednesday,
                                    DayOfWeek.Thursday
                                },
                            Sessions =
                                new[]
                                {
                                    new Session("Main",
                                                TimeZoneInfo.ConvertTimeToUtc(dateUsCentral + new TimeSpan(17,1,0), usCentralTZ).TimeOfDay,
                                                TimeZoneInfo.ConvertTimeToUtc(dateUsCentral + new TimeSpan(15,59,0), usCentralTZ).TimeOfDay, SessionType.Main),
                                }
                        }
                    }
                },
                new MessageSessionsContainer
                {
                    Id = "index_sydney",
                    Name = "Index Sydney",
                    Description = "Index Sydney trading hours",
                    SessionsSets = new[]
                    {
                        new SessionsSet
                        {
                            // Boundaries in US Central time, Monday to Friday: a day span 09:51 to
                            // 16:29 and an overnight span 17:11 to 06:59.
                            Days =
                                new[]
                                {
                                    DayOfWeek.Monday, DayOfWeek.Tuesday, DayOfWeek.Wednesday, DayOfWeek.Thursday, DayOfWeek.Friday
                                },
                            Sessions =
                                new[]
                                {
                                    new Session("Main",
                                                TimeZoneInfo.ConvertTimeToUtc(dateUsCentral + new TimeSpan(9,51,0), usCentralTZ).TimeOfDay,
                                                TimeZoneInfo.ConvertTimeToUtc(dateUsCentral + new TimeSpan(16,29,0), usCentralTZ).TimeOfDay, SessionType.Main),
                                                new Session("Main",
                                                TimeZoneInfo.ConvertTimeToUtc(dateUsCentral + new TimeSpan(17,11,0), usCentralTZ).TimeOfDay,
                                                TimeZoneInfo.ConvertTimeToUtc(dateUsCentral + new TimeSpan(6,59,0), usCentralTZ).TimeOfDay, SessionType.Main),
                                }
                        }
                    }
                },
                new MessageSessionsContainer
                {
                    Id = "CN50_USD",
                    Name = "CHINA A50",
                    Description = "CHINA A50 trading hours",
                    SessionsSets = new[]
                    {
                        new SessionsSet
                        {
                            // Boundaries in Singapore time, Monday to Friday: 09:01 to 16:29 and
                            // an overnight span 17:01 to 04:44.
                            Days =
                                new[]
                                {
                                    DayOfWeek.Monday, DayOfWeek.Tuesday, DayOfWeek.Wednesday, DayOfWeek.Thursday, DayOfWeek.Friday
                                },
                            Sessions =
                                new[]
                                {
                                    new Session("Main",
                                                TimeZoneInfo.ConvertTimeToUtc(dateSingapore + new TimeSpan(9,1,0), singaporeTZ).TimeOfDay,
                                                TimeZoneInfo.ConvertTimeToUtc(dateSingapore + new TimeSpan(16,29,0), singaporeTZ).TimeOfDay, SessionType.Main),
                                                new Session("Main",
                                                TimeZoneInfo.ConvertTimeToUtc(dateSingapore + new TimeSpan(17,1,0), singaporeTZ).TimeOfDay,
                                                TimeZoneInfo.ConvertTimeToUtc(dateSingapore + new TimeSpan(4,44,0), singaporeTZ).TimeOfDay, SessionType.Main),
                                }
                        }
                    }
                },
                new MessageSessionsContainer
                {
                    Id = "SG30_SGD",
                    Name = "SINGAPORE 30",
                    Description = "SINGAPORE 30 trading hours",
                    SessionsSets = new[]
                    {
                        new SessionsSet
                        {
                            // Boundaries in Singapore time, Monday to Friday: 08:31 to 17:19 and
                            // an overnight span 17:51 to 05:14.
                            Days =
                                new[]
                                {
                                    DayOfWeek.Monday, DayOfWeek.Tuesday, DayOfWeek.Wednesday, DayOfWeek.Thursday, DayOfWeek.Friday
                                },
                            Sessions =
                                new[]
                                {
                                    new Session("Main",
                                                TimeZoneInfo.ConvertTimeToUtc(dateSingapore + new TimeSpan(8,31,0), singaporeTZ).TimeOfDay,
                                                TimeZoneInfo.ConvertTimeToUtc(dateSingapore + new TimeSpan(17,19,0), singaporeTZ).TimeOfDay, SessionType.Main),
                                                new Session("Main",
                                                TimeZoneInfo.ConvertTimeToUtc(dateSingapore + new TimeSpan(17,51,0), singaporeTZ).TimeOfDay,
                                                TimeZoneInfo.ConvertTimeToUtc(dateSingapore + new TimeSpan(5,14,0), singaporeTZ).TimeOfDay, SessionType.Main),
                                }
                        }
                    }
                },
                new MessageSessionsContainer
                {
                    Id = "index_frankfurt",
                    Name = "Index Frankfurt",
                    Description = "Index Frankfurt trading hours",
                    SessionsSets = new[]
                    {
                        new SessionsSet
                        {
                            // Boundaries in Central European time, 01:16 to 21:59 within one day,
                            // Monday to Friday.
                            Days =
                                new[]
                                {
                                    DayOfWeek.Monday, DayOfWeek.Tuesday, DayOfWeek.Wednesday, DayOfWeek.Thursday, DayOfWeek.Friday
                                },
                            Sessions =
                                new[]
                                {
                                    new Session("Main",
                                                TimeZoneInfo.ConvertTimeToUtc(dateGermany + new TimeSpan(1,16,0), germanyTZ).TimeOfDay,
                                                TimeZoneInfo.ConvertTimeToUtc(dateGermany + new TimeSpan(21,59,0), germanyTZ).TimeOfDay, SessionType.Main),
                                }
                        }
                    }
                },
                new MessageSessionsContainer
                {
                    Id = "CH20_CHF",
                    Name = "SWITZERLAND 20",
                    Description = "SWITZERLAND 20 trading hours",
                    SessionsSets = new[]
                    {
                        new SessionsSet
                        {
                            // Boundaries in Central European time, 08:01 to 21:59, Monday to
                            // Friday.
                            Days =
                                new[]
                                {
                                    DayOfWeek.Monday, DayOfWeek.Tuesday, DayOfWeek.Wednesday, DayOfWeek.Thursday, DayOfWeek.Friday
                                },
                            Sessions =
                                new[]
                                {
                                    new Session("Main",
                                                TimeZoneInfo.ConvertTimeToUtc(dateGermany + new TimeSpan(8,1,0), germanyTZ).TimeOfDay,
                                                TimeZoneInfo.ConvertTimeToUtc(dateGermany + new TimeSpan(21,59,0), germanyTZ).TimeOfDay, SessionType.Main),
                                }
                        }
                    }
                },
                new MessageSessionsContainer
                {
                    Id = "index_hong_kong",
                    Name = "Index Paris",
                    Description = "Index Paris trading hours",
                    SessionsSets = new[]
                    {
                        new SessionsSet
                        {
                            // Three spans in China time, Monday to Friday: 09:16 to 11:59, 13:01
                            // to 16:29, and 17:16 to 02:59 the next day.
                            Days =
                                new[]
                                {
                                    DayOfWeek.Monday, DayOfWeek.Tuesday, DayOfWeek.Wednesday, DayOfWeek.Thursday, DayOfWeek.Friday
                                },
                            Sessions =
                                new[]
                                {
                                    new Session("Main",
                                                TimeZoneInfo.ConvertTimeToUtc(dateChina + new TimeSpan(9,16,0), chinaTZ).TimeOfDay,
                                                TimeZoneInfo.ConvertTimeToUtc(dateChina + new TimeSpan(11,59,0), chinaTZ).TimeOfDay, SessionType.Main),
                                                new Session("Main",
                                                TimeZoneInfo.ConvertTimeToUtc(dateChina + new TimeSpan(13,1,0), chinaTZ).TimeOfDay,
                                                TimeZoneInfo.ConvertTimeToUtc(dateChina + new TimeSpan(16,29,0), chinaTZ).TimeOfDay, SessionType.Main),
                                                new Session("Main",
                                                TimeZoneInfo.ConvertTimeToUtc(dateChina + new TimeSpan(17,16,0), chinaTZ).TimeOfDay,
                                                TimeZoneInfo.ConvertTimeToUtc(dateChina + new TimeSpan(2,59,0), chinaTZ).TimeOfDay, SessionType.Main),
                                }
                        }
                    }
                },
                new MessageSessionsContainer
                {
                    Id = "UK100_GBP",
                    Name = "UK 100",
                    Description = "UK 100 trading hours",
                    SessionsSets = new[]
                    {
                        new SessionsSet
                        {
                            // UK time 01:01 to 20:59; the GMT Standard Time zone includes British
                            // summer time, so the UTC boundaries move by an hour between seasons.
                            Days =
                                new[]
                                {
                                    DayOfWeek.Monday, DayOfWeek.Tuesday, DayOfWeek.Wednesday, DayOfWeek.Thursday, DayOfWeek.Friday
                                },
                            Sessions =
                                new[]
                                {
                                    new Session("Main",
                                                TimeZoneInfo.ConvertTimeToUtc(dateUk + new TimeSpan(1,1,0), ukTZ).TimeOfDay,
                                                TimeZoneInfo.ConvertTimeToUtc(dateUk + new TimeSpan(20,59,0), ukTZ).TimeOfDay, SessionType.Main),
                                }
                        }
                    }
                },
                new MessageSessionsContainer
                {
                    Id = "ESPIX_EUR",
                    Name = "SPAIN 35",
                    Description = "SPAIN 35 trading hours",
                    SessionsSets = new[]
                    {
                        new SessionsSet
                        {
                            // Uses the Central European zone, 01:01 to 20:59, Monday to Friday.
                            Days =
                                new[]
                                {
                                    DayOfWeek.Monday, DayOfWeek.Tuesday, DayOfWeek.Wednesday, DayOfWeek.Thursday, DayOfWeek.Friday
                                },
                            Sessions =
                                new[]
                                {
                                    new Session("Main",
                                                TimeZoneInfo.ConvertTimeToUtc(dateGermany + new TimeSpan(1,1,0), germanyTZ).TimeOfDay,
                                                TimeZoneInfo.ConvertTimeToUtc(dateGermany + new TimeSpan(20,59,0), germanyTZ).TimeOfDay, SessionType.Main),
                                }
                        }
                    }
                },
                new MessageSessionsContainer
                {
                    Id = "BCO_USD",
                    Name = "BRENT CRUDE OIL",
                    Description = "BRENT CRUDE OIL trading hours",
                    SessionsSets = new[]
                    {
                        new SessionsSet
                        {
                            // UK time 01:01 to 22:59, Monday to Friday.
                            Days =
                                new[]
                                {
                                    DayOfWeek.Monday, DayOfWeek.Tuesday, DayOfWeek.Wednesday, DayOfWeek.Thursday, DayOfWeek.Friday
                                },
                            Sessions =
                                new[]
                                {
                                    new Session("Main",
                                                TimeZoneInfo.ConvertTimeToUtc(dateUk + new TimeSpan(1,1,0), ukTZ).TimeOfDay,
                                                TimeZoneInfo.ConvertTimeToUtc(dateUk + new TimeSpan(22,59,0), ukTZ).TimeOfDay, SessionType.Main),
                                }
                        }
                    }
                },
                new MessageSessionsContainer
                {
                    Id = "CORN_USD",
                    Name = "CORN",
                    Description = "CORN trading hours",
                    SessionsSets = new[]
                    {
                        new SessionsSet
                        {
                            // Two US Central spans, Sunday to Thursday: an overnight span 19:01 to
                            // 07:44 and a day span 08:31 to 13:19.
                            Days =
                                new[]
                                {
                                    DayOfWeek.Sunday, DayOfWeek.Monday, DayOfWeek.Tuesday, DayOfWeek.Wednesday, DayOfWeek.Thursday
                                },
                            Sessions =
                                new[]
                                {
                                    new Session("Main",
                                                TimeZoneInfo.ConvertTimeToUtc(dateUsCentral + new TimeSpan(19,1,0), usCentralTZ).TimeOfDay,
                                                TimeZoneInfo.ConvertTimeToUtc(dateUsCentral + new TimeSpan(7,44,0), usCentralTZ).TimeOfDay, SessionType.Main),
                                                new Session("Main",
                                                TimeZoneInfo.ConvertTimeToUtc(dateUsCentral + new TimeSpan(8,31,0), usCentralTZ).TimeOfDay,
                                                TimeZoneInfo.ConvertTimeToUtc(dateUsCentral + new TimeSpan(13,19,0), usCentralTZ).TimeOfDay, SessionType.Main),
                                }
                        }
                    }
                },
                new MessageSessionsContainer
                {
                    Id = "NATGAS_USD",
                    Name = "NATURAL GAS",
                    Description = "NATURAL GAS trading hours",
                    SessionsSets = new[]
                    {
                        new SessionsSet
                        {
                            // New York time 18:01 to 16:59 the next day, Sunday to Thursday.
                            Days =
                                new[]
                                {
                                    DayOfWeek.Sunday, DayOfWeek.Monday, DayOfWeek.Tuesday, DayOfWeek.Wednesday,
                                    DayOfWeek.Thursday
                                },
                            Sessions =
                                new[]
                                {
                                    new Session("Main",
                                                TimeZoneInfo.ConvertTimeToUtc(dateUsEastern + new TimeSpan(18,1,0), usEasternTZ).TimeOfDay, 
                                                TimeZoneInfo.ConvertTimeToUtc(dateUsEastern + new TimeSpan(16,59,0), usEasternTZ).TimeOfDay, SessionType.Main),
                                }
                        }
                    }
                }
            };

            return result;
        }

        /// <summary>
        /// Lists open orders of every stored account. Take-profit, stop-loss and trailing-stop
        /// orders are resolved through their trade, which supplies the instrument, size and side;
        /// these close orders are also stored in closeOrdersCache, and trailing ones in
        /// trailingStopOrders, for the streaming handlers to update later.
        /// </summary>
        public override IList<MessageOpenOrder> GetPendingOrders(CancellationToken token)
        {
            var result = new List<MessageOpenOrder>();
            foreach (var accountInfo in this.accountsSummaryOanda.Values)
            {
                var accountOrders = Rest.GetPendingOrders(this.httpClient, accountInfo.Id, token);
                // An account whose response has no order list is skipped rather than treated as an
                // error.
                if (accountOrders.Orders == null)
                {
                    continue;
                }

                foreach (var orderOanda in accountOrders.Orders)
                {
                    // Try to find instrument, because if it's order close, it haz no InstrumentID
                    string insID = orderOanda.InstrumentId;
                    // trade stays null for ordinary orders and is set only for close orders, which
                    // later decides whether quantity and side come from the trade.
                    TradeOanda trade = null;
                    if( OandaV20Utils.GetEnumValue(orderOanda.OrderType) == OrderTypeOanda.TakeProfit || 
                        OandaV20Utils.GetEnumValue(orderOanda.OrderType) == OrderTypeOanda.StopLoss ||
                        OandaV20Utils.GetEnumValue(orderOanda.OrderType) == OrderTypeOanda.TrailingStopLoss)
                    {
                        // A null response or trade drops this order from the result and continues
                        // with the next one.
                        TradeIdResponce tradeResponce = Rest.GetSingleTrade(this.httpClient, accountInfo.Id, orderOanda.TradeID, token);
                        var single = tradeResponce?.Trade;
                        if (single == null)
                        {
                            continue;
                        }
                        trade = single;
                        insID = trade.InstrumentId;
                    }

                    // Try to find instrument(there are old pending orders, whose instruments not supported by Oanda now)
                    InstrumentOanda instrument;
                    // Orders on instruments that GetSymbols did not cache are skipped.
                    if (!this.instruments.TryGetValue(insID, out instrument))
                        continue;
                    
                    // Quantity in lots is the absolute unit amount over MinimumTradeSize: -2500
                    // units with a minimum of 1 gives 2500 lots, and the side comes from the sign.
                    var order = new MessageOpenOrder(insID)
                                 {
                                     AccountId = accountInfo.Id,
                                     OrderTypeId = OandaV20Utils.GetOrderType(OandaV20Utils.GetEnumValue(orderOanda.OrderType)),
                                     OrderId = orderOanda.Id,
                                     Side = OandaV20Utils.GetSide(orderOanda.Amount),
                                     TotalQuantity =
                                         Math.Abs(orderOanda.Amount / instrument.MinimumTradeSize),
                                     Status = OrderStatus.Opened,
                                     TimeInForce = OandaV20Utils.GetTiff(OandaV20Utils.GetEnumValue(orderOanda.TimeInForce)),
                                     ExpirationTime = orderOanda.GTDTime,
                                     LastUpdateTime = orderOanda.CreationTime
                                 };

                    // Set proper TotalAmount to close orders
                    if( trade != null)
                    {
                        // For close orders the trade supplies the values: a trade of +3000 units
                        // gives 3000 lots on the opposite side, and the trade id becomes
                        // PositionId, the key under which closeOrdersCache stores the order.
                        order.PositionId = orderOanda.TradeID;
                        order.TotalQuantity = Math.Abs(trade.CurrentUnits / instrument.MinimumTradeSize);
                        order.Side = OandaV20Utils.GetSide(-trade.CurrentUnits); // Reverse side of position
                        this.CacheCloseOrder(order);
                    }

                    switch (OandaV20Utils.GetEnumValue(orderOanda.OrderType))
                    {
                        case OrderTypeOanda.TrailingStopLoss:
                            // Distance is a price offset; dividing by TickSize gives ticks, e.g.
                            // 0.0050 / 0.00001 = 500. Decimal arithmetic keeps such quotients of
                            // short decimal values exact, where double division can land slightly
                            // off.
                            order.TrailOffset = (double)(((decimal)orderOanda.Distance) / ((decimal)instrument.TickSize));
                            order.TriggerPrice = orderOanda.TrailingStopValue;
                            this.AddTrailingOrderToCache(order);
                            break;
                        case OrderTypeOanda.Stop:
                        case OrderTypeOanda.MarketIfTouched:
                        case OrderTypeOanda.StopLoss:
                            // Stop, market-if-touched and stop-loss orders show their price as the
                            // trigger price; every other type, including take profit and limit,
                            // shows it as the order price.
                            order.TriggerPrice = orderOanda.Price;
                            break;
                        default:
                            order.Price = orderOanda.Price;
                            break;
                    }

                    if (orderOanda.TakeProfitOnFill != null)
                    {
                        // Attached take profit and stop loss use absolute prices.
                        order.TakeProfit = SlTpHolder.CreateTP(orderOanda.TakeProfitOnFill.Price);
                    }

                    if (orderOanda.StopLossOnFill != null)
                    {
                        order.StopLoss = SlTpHolder.CreateSL(orderOanda.StopLossOnFill.Price, PriceMeasurement.Absolute, false);
                    }

                    if (orderOanda.TrailingStopLossOnFill != null)
                    {
                        // When an order carries both a stop loss and a trailing stop loss, this
                        // later assignment replaces the stop loss with the trailing one, expressed
                        // as an offset in ticks.
                        order.StopLoss = SlTpHolder.CreateSL((double)(((decimal)orderOanda.TrailingStopLossOnFill.Distance) / ((decimal)instrument.TickSize)),
                                                                PriceMeasurement.Offset,
                                                                true);
                    }

                    result.Add(order);
                }
            }

            return result;
        }

        /// <summary>
        /// Each open trade becomes its own position identified by the trade id. The trade's
        /// financing is stored in currentPositionState so CalculatePnL has a fee before the account
        /// loop first replaces the state.
        /// </summary>
        public override IList<MessageOpenPosition> GetPositions(CancellationToken token)
        {
            var result = new List<MessageOpenPosition>();
            foreach (var accountInfo in this.accountsSummaryOanda.Values)
            {
                // A null response or trade list skips the account.
                var trades = Rest.GetOpenTrades(this.httpClient, accountInfo.Id, token)?.Trades;
                if (trades == null)
                {
                    continue;
                }

                foreach (var trade in trades)
                {
                    InstrumentOanda ins;
                    // Trades on instruments missing from the cache are left out, and no financing
                    // is stored for them.
                    if (this.instruments.TryGetValue(trade.InstrumentId, out ins))
                    {
                        var position = new MessageOpenPosition(ins.Id)
                                           {
                                               AccountId = accountInfo.Id,
                                               PositionId = trade.Id,
                                               OpenPrice = trade.Price,
                                               Quantity = Math.Abs(trade.CurrentUnits / ins.MinimumTradeSize),
                                               Side = OandaV20Utils.GetSide(trade.CurrentUnits),
                                               OpenTime = trade.OpenTime
                                           };
                        result.Add(position);

                        // Only Financing is set here; unrealized P/L stays at its default until
                        // TimerUpdateAccounts stores a full state for this trade.
                        this.currentPositionState[trade.Id] =
                            new CalculatedTradeState { Financing = trade.Financing, };
                    }
                }
            }

            return result;
        }

        public override TradesHistoryMetadata GetTradesMetadata()
        {
            // Trades may be stored locally by the platform and also reloaded from the server.
            return new TradesHistoryMetadata { AllowLocalStorage = true, AllowReloadFromServer = true };
        }

        /// <summary>
        /// Collects fill transactions per account in the requested range: the range is first
        /// resolved into pages, with 1000 passed as the page-size argument, and each page is then
        /// fetched and mapped through GenerateTrade.
        /// </summary>
        public override IList<MessageTrade> GetTrades(TradesHistoryRequestParameters parameters)
        {
            var result = new List<MessageTrade>();

            foreach (var accountInfo in this.accountsSummaryOanda.Values)
            {
                if (parameters.CancellationToken.IsCancellationRequested)
                {
                    break;
                }

                try
                {
                    // The type filter is sent with the page request, and the Where below checks
                    // the type again on each returned transaction.
                    var partitions = Rest.GetTransactionsPage(this.httpClient,
                                                              accountInfo.Id,
                                                              parameters.From,
                                                              parameters.To,
                                                              1000,
                                                              new[] { TransactionTypeEnum.OrderFill },
                                                              parameters.CancellationToken).Pages;
                    foreach (var partition in partitions)
                    {
                        if (parameters.CancellationToken.IsCancellationRequested)
                        {
                            break;
                        }

                        var transactions = Rest.GetTransactions(this.httpClient, partition, parameters.CancellationToken)
                                               ?.Transactions;
                        // GenerateTrade returns null for uncached instruments or accounts and for
                        // fills that moved no units; those are dropped. Pages already added stay
                        // in the result if a later page throws, since the exception is logged per
                        // account.
                        result.AddRange(transactions.Where(transaction =>
                            OandaV20Utils.GetEnumValue(transaction.TransactionType) 
                                    == TransactionTypeEnum.OrderFill).Select(GenerateTrade).Where(x => x != null));
                    }
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex);
                }
            }

            return result;
        }

        public override IList<MessageOrderHistory> GetOrdersHistory(
            OrdersHistoryRequestParameters parameters)
        {
            // Server-side type filter; the switch below maps exactly these types and skips any
            // other.
            var transactionTypeArray = new[]
                                           {
                                               TransactionTypeEnum.MarketOrder, TransactionTypeEnum.MarketOrderReject,
                                               TransactionTypeEnum.LimitOrder,
                                               TransactionTypeEnum.LimitOrderReject, TransactionTypeEnum.StopOrder,
                                               TransactionTypeEnum.StopOrderReject,
                                               TransactionTypeEnum.MarketIfTouchedOrder,
                                               TransactionTypeEnum.MarketIfTouchedOrderReject,
                                               TransactionTypeEnum.OrderCancel, TransactionTypeEnum.OrderFill
                                           };
            var result =
                new List<MessageOrderHistory>();

            // Each transaction becomes one history entry, so an order that was created and later
            // filled appears as separate entries with their own statuses.
            foreach (var accountInfo in this.accountsSummaryOanda.Values)
            {
                // Cancellation is checked per account, per page and per transaction, and stops
                // with the entries collected so far.
                if (parameters.CancellationToken.IsCancellationRequested)
                {
                    break;
                }

                try
                {
                    var partitions = Rest.GetTransactionsPage(this.httpClient,
                                                              accountInfo.Id,
                                                              parameters.From,
                                                              parameters.To,
                                                              1000,
                                                              transactionTypeArray,
                                                              parameters.CancellationToken).Pages;
                    foreach (var partition in partitions)
                    {
                        if (parameters.CancellationToken.IsCancellationRequested)
                        {
                            break;
                        }

                        // A page whose response has no transaction list contributes nothing.
                        var transactions = Rest.GetTransactions(this.httpClient, partition, parameters.CancellationToken);
                        if (transactions.Transactions != null)
                        {
                            foreach (var transaction in transactions.Transactions)
                            {
                                if (parameters.CancellationToken.IsCancellationRequested)
                                {
                                    break;
                                }

                                InstrumentOanda instrument;
                                // Transactions without an instrument id, or for an instrument not
                                // cached, are skipped.
                                if (string.IsNullOrEmpty(transaction.InstrumentId) || !this.instruments.TryGetValue(transaction.InstrumentId, out instrument))
                                {
                                    continue;
                                }

                                var order = new MessageOrderHistory(instrument.Id);
                                // Creation types set the order type and Opened, reject types
                                // Rejected; limit prices go to Price, stop and market-if-touched
                                // prices to TriggerPrice. Cancel and fill entries get only a
                                // status, no order type or price.
                                switch (OandaV20Utils.GetEnumValue(transaction.TransactionType))
                                {
                                    case TransactionTypeEnum.MarketOrder:
                                        order.OrderTypeId = "Market";
                                        order.Status = OrderStatus.Opened;
                                        break;
                                    case TransactionTypeEnum.MarketOrderReject:
                                        order.OrderTypeId = "Market";
                                        order.Status = OrderStatus.Rejected;
                                        break;
                                    case TransactionTypeEnum.LimitOrder:
                                        order.OrderTypeId = "Limit";
                                        order.Price = transaction.Price;
                                        order.Status = OrderStatus.Opened;
                                        break;
                                    case TransactionTypeEnum.LimitOrderReject:
                                        order.OrderTypeId = "Limit";
                                        order.Price = transaction.Price;
                                        order.Status = OrderStatus.Rejected;
                                        break;
                                    case TransactionTypeEnum.StopOrder:
                                        order.OrderTypeId = "Stop";
                                        order.TriggerPrice = transaction.Price;
                                        order.Status = OrderStatus.Opened;
                                        break;
                                    case TransactionTypeEnum.StopOrderReject:
                                        order.OrderTypeId = "Stop";
                                        order.TriggerPrice = transaction.Price;
                                        order.Status = OrderStatus.Rejected;
                                        break;
                                    case TransactionTypeEnum.MarketIfTouchedOrder:
                                        order.OrderTypeId = "MarketIfTouched";
                                        order.TriggerPrice = transaction.Price;
                                        order.Status = OrderStatus.Opened;
                                        break;
                                    case TransactionTypeEnum.MarketIfTouchedOrderReject:
                                        order.OrderTypeId = "MarketIfTouched";
                                        order.TriggerPrice = transaction.Price;
                                        order.Status = OrderStatus.Rejected;
                                        break;
                                    case TransactionTypeEnum.OrderCancel:
                                        order.Status = OrderStatus.Cancelled;
                                        break;
                                    case TransactionTypeEnum.OrderFill:
                                        order.Status = OrderStatus.Filled;
                                        break;
                                    default:
                                        continue;
                                }

                                // Fill and cancel transactions name their order in OrderID;
                                // creation transactions have none, so the transaction id is used,
                                // the same id the streaming handler uses for new orders.
                                order.OrderId = transaction.OrderID ?? transaction.TransactionID;
                                order.AccountId = transaction.AccountID;
                                order.Side = OandaV20Utils.GetSide(transaction.Amount);
                                // Lots from signed units: -5000 units with minimum 1 gives 5000
                                // lots on the side given by the sign.
                                order.TotalQuantity = Math.Abs(transaction.Amount / instrument.MinimumTradeSize);
                                order.LastUpdateTime = transaction.Time;
                                order.TimeInForce = OandaV20Utils.GetTiff(OandaV20Utils.GetEnumValue(transaction.TimeInForce));
                                order.ExpirationTime = transaction.GTDTime;
                                // OriginalStatus keeps the raw transaction type text next to the
                                // mapped status.
                                order.OriginalStatus = transaction.TransactionType.ToString();
                                order.PositionId = transaction.TradeID;
                                result.Add(order);
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex);
                }
            }

            return result;
        }

        /// <summary>
        /// Serves time aggregation only. The end is clamped to now, the period is mapped to a
        /// server granularity, and when OandaV20Utils.SplitHistory cuts the range into several
        /// parts they are loaded in parallel, at most ten at a time through the semaphore, and
        /// concatenated in range order.
        /// </summary>
        public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters)
        {
            var historyAggregation = requestParameters.Aggregation;
            if (!(historyAggregation is HistoryAggregationTime historyAggregationTime))
            {
                // Non-time aggregations return an empty list, while the early exits below return
                // null.
                return new List<IHistoryItem>();
            }

            var fromTime = requestParameters.FromTime;
            var toTime = requestParameters.ToTime;
            var currentTimeUTC = Core.Instance.TimeUtils.DateTimeUtcNow;
            // An end in the future is clamped to the current UTC time, e.g. a request ending
            // tomorrow ends now.
            if (toTime > currentTimeUTC)
            {
                toTime = currentTimeUTC;
            }

            var period = historyAggregationTime.Period;

            IList<IHistoryItem> result = null;
            try
            {
                // A request already cancelled returns null without any server call.
                if (requestParameters.CancellationToken.IsCancellationRequested)
                {
                    return result;
                }

                // Only these exact multiples have a granularity; 7 minutes or 2 days map to null,
                // and the method returns null for them.
                GranularityEnum? oandaPeriod = period.BasePeriod switch
                {
                    BasePeriod.Second when period.PeriodMultiplier == 5 => GranularityEnum.S5,
                    BasePeriod.Second when period.PeriodMultiplier == 10 => GranularityEnum.S10,
                    BasePeriod.Second when period.PeriodMultiplier == 15 => GranularityEnum.S15,
                    BasePeriod.Second when period.PeriodMultiplier == 30 => GranularityEnum.S30,
                    BasePeriod.Minute when period.PeriodMultiplier == 1 => GranularityEnum.M1,
                    BasePeriod.Minute when period.PeriodMultiplier == 2 => GranularityEnum.M2,
                    BasePeriod.Minute when period.PeriodMultiplier == 3 => GranularityEnum.M3,
                    BasePeriod.Minute when period.PeriodMultiplier == 4 => GranularityEnum.M4,
                    BasePeriod.Minute when period.PeriodMultiplier == 5 => GranularityEnum.M5,
                    BasePeriod.Minute when period.PeriodMultiplier == 10 => GranularityEnum.M10,
                    BasePeriod.Minute when period.PeriodMultiplier == 15 => GranularityEnum.M15,
                    BasePeriod.Minute when period.PeriodMultiplier == 30 => GranularityEnum.M30,
                    BasePeriod.Hour when period.PeriodMultiplier == 1 => GranularityEnum.H1,
                    BasePeriod.Hour when period.PeriodMultiplier == 2 => GranularityEnum.H2,
                    BasePeriod.Hour when period.PeriodMultiplier == 3 => GranularityEnum.H3,
                    BasePeriod.Hour when period.PeriodMultiplier == 4 => GranularityEnum.H4,
                    BasePeriod.Hour when period.PeriodMultiplier == 6 => GranularityEnum.H6,
                    BasePeriod.Hour when period.PeriodMultiplier == 8 => GranularityEnum.H8,
                    BasePeriod.Hour when period.PeriodMultiplier == 12 => GranularityEnum.H12,
                    BasePeriod.Day when period.PeriodMultiplier == 1 => GranularityEnum.D,
                    BasePeriod.Week when period.PeriodMultiplier == 1 => GranularityEnum.W,
                    BasePeriod.Month when period.PeriodMultiplier == 1 => GranularityEnum.M,
                    _ => null,
                };

                if (oandaPeriod == null)
                {
                    return result;
                }

                // Symbols not cached by GetSymbols return null without a request.
                if (!this.instruments.ContainsKey(requestParameters.SymbolId))
                {
                    return result;
                }

                // The current time is passed separately from toTime; a single range is loaded
                // directly on the calling thread.
                var splited = OandaV20Utils.SplitHistory(period,
                                                         fromTime,
                                                         toTime,
                                                         Core.Instance.TimeUtils
                                                             .DateTimeUtcNow);
                // Several ranges are loaded as separate tasks, each waiting on the semaphore in
                // GetHistory.
                if (splited.Length > 1)
                {
                    result = new List<IHistoryItem>();

                    var historyLoadTasks = new List<Task<List<IHistoryItem>>>();
                    foreach (var rng in splited)
                    {
                        if (requestParameters.CancellationToken.IsCancellationRequested)
                        {
                            return result;
                        }

                        // rng is the foreach variable, which each lambda captures per iteration,
                        // so every task loads its own range.
                        historyLoadTasks.Add(
                            Task.Factory.StartNew(() =>
                                                      this.GetHistory(requestParameters.SymbolId,
                                                                      historyAggregationTime.HistoryType, rng.From,
                                                                      rng.To, oandaPeriod.Value,
                                                                      requestParameters.CancellationToken)));
                    }

                    var historyLoadTasksArray = historyLoadTasks.ToArray();
                    // Blocks until every range finishes. If any task throws, including a
                    // cancellation while waiting for a permit, WaitAll throws, the catch below
                    // logs it, and the empty list created above is returned.
                    Task.WaitAll(historyLoadTasksArray);

                    // Pre-sizing with the total count avoids regrowth; results are read in task
                    // creation order, so bars follow the order of the ranges returned by
                    // SplitHistory.
                    var historyItemGroups = new List<IHistoryItem>(historyLoadTasks.Sum(x => x.Result?.Count ?? 0));
                    foreach (var task in historyLoadTasks.Select(x => x.Result))
                    {
                        if (task != null && task.Count > 0)
                        {
                            historyItemGroups.AddRange(task);
                        }
                    }

                    result = historyItemGroups;
                }
                else
                {
                    // A single range uses the original, already clamped bounds.
                    result = this.GetHistory(requestParameters.SymbolId, historyAggregationTime.HistoryType, fromTime,
                                             toTime, oandaPeriod.Value, requestParameters.CancellationToken);
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }

            return result;
        }

        public override HistoryMetadata GetHistoryMetadata(CancellationToken cancelationToken)
        {
            var metadata = new HistoryMetadata();

            // Only time aggregation, matching the first check in LoadHistory.
            metadata.AllowedAggregations = ["Time"];

            metadata.AllowedPeriodsHistoryAggregationTime = new[]
                                                                {
                                                                    Period.SECOND5, Period.SECOND10, Period.SECOND15,
                                                                    Period.SECOND30,
                                                                    Period.MIN1, Period.MIN2, Period.MIN3, Period.MIN4,
                                                                    Period.MIN5, Period.MIN10,
                                                                    Period.MIN15, Period.MIN30, Period.HOUR1,
                                                                    Period.HOUR2, Period.HOUR3,
                                                                    Period.HOUR4, Period.HOUR6, Period.HOUR8,
                                                                    Period.HOUR12, Period.DAY1,
                                                                    Period.MONTH1
                                                                };

            // Last history is served from mid prices, as mapped in GetHistory.
            metadata.AllowedHistoryTypesHistoryAggregationTime = new[]
                                                                     {
                                                                         HistoryType.Bid, HistoryType.Ask,
                                                                         HistoryType.Last
                                                                     };

            return metadata;
        }

        /// <summary>
        /// Loads candles for one range and one price side. The semaphore Wait is outside the try,
        /// so Release in finally only runs for a permit actually taken; a cancel while waiting
        /// throws OperationCanceledException to the caller.
        /// </summary>
        private List<IHistoryItem> GetHistory(string symbolId, HistoryType historyType, DateTime fromTime,
            DateTime toTime, GranularityEnum oandaPeriod, CancellationToken cancellationToken)
        {
            this.historyThreadSemaphore.Wait(cancellationToken);
            try
            {
                if (cancellationToken.IsCancellationRequested)
                {
                    return new List<IHistoryItem>();
                }

                // The price letter chooses the side the server fills: B for bid, A for ask and M
                // for mid, which stands in for HistoryType.Last.
                var reqCandles = new CandlesRequest
                                     {
                                         InstrumentId = symbolId,
                                         price = historyType switch
                                         {
                                             HistoryType.Bid => "B",
                                             HistoryType.Ask => "A",
                                             HistoryType.Last => "M",
                                             _ => null,
                                         },
                                         granularity = oandaPeriod,
                                         from = fromTime,
                                         to = toTime,
                                         smooth = this.smothedCandles
                                     };

                CandlesResponse response = null;
                try
                {
                    // Request errors are logged and end in an empty list, so one failed range
                    // leaves a gap instead of failing the whole load.
                    response = Rest.GetCandles(this.httpClient, reqCandles, cancellationToken);
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex);
                }

                if (response == null)
                {
                    return new List<IHistoryItem>();
                }

                // Each candle becomes a bar stamped with its start time in ticks and the prices of
                // the side chosen above; volume becomes the tick count through an int conversion.
                return response.Candles == null
                    ? new List<IHistoryItem>()
                    : historyType switch
                        {
                            HistoryType.Bid => response.Candles.Select(candle => new HistoryItemBar
                            {
                                TicksLeft = candle.Time.Ticks,
                                Open = candle.Bid.Open,
                                Close = candle.Bid.Close,
                                High = candle.Bid.High,
                                Low = candle.Bid.Low,
                                Ticks = (long)(int)candle.Volume
                            }).ToList<IHistoryItem>(),
                            HistoryType.Ask => response.Candles.Select(candle => new HistoryItemBar
                            {
                                TicksLeft = candle.Time.Ticks,
                                Open = candle.Ask.Open,
                                Close = candle.Ask.Close,
                                High = candle.Ask.High,
                                Low = candle.Ask.Low,
                                Ticks = (long)(int)candle.Volume
                            }).ToList<IHistoryItem>(),
                            HistoryType.Last => response.Candles.Select(candle => new HistoryItemBar
                            {
                                TicksLeft = candle.Time.Ticks,
                                Open = candle.Mid.Open,
                                Close = candle.Mid.Close,
                                High = candle.Mid.High,
                                Low = candle.Mid.Low,
                                Ticks = (long)(int)candle.Volume
                            }).ToList<IHistoryItem>(),
                            _ => new List<IHistoryItem>(),
                        };
            }
            finally
            {
                this.historyThreadSemaphore.Release();
            }
        }

        /// <summary>
        /// Builds the server's order body through OandaV20Utils.CreateOrderRequest, scaled by the
        /// instrument's MinimumTradeSize, and posts it. The success result carries the create
        /// transaction id, which the transaction stream later uses as OrderId when it announces the
        /// new order.
        /// </summary>
        public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters orderData)
        {
            if (!this.instruments.TryGetValue(orderData.SymbolId, out var instrumentoanda))
            {
                return TradingOperationResult.CreateError(orderData.RequestId, "Unknown symbol");
            }

            try
            {
                var placeOrderRequest = new PlaceOrderRequest();
                OandaV20Utils.CreateOrderRequest(orderData, placeOrderRequest, instrumentoanda.MinimumTradeSize);
                // CreateOrderRequest leaves Order null when it cannot map the request; that is
                // returned as an error without contacting the server.
                if (placeOrderRequest.Order == null)
                {
                    return TradingOperationResult.CreateError(orderData.RequestId,
                                                              "Incorrect order request parameters");
                }

                var orderTransaction = Rest.PostOrder(this.httpClient, orderData.Account.Id, placeOrderRequest,
                                                      orderData.CancellationToken);
                // Any failure, including a response without a create transaction, is caught below
                // and returned as an error with the exception message.
                var transID = orderTransaction.OrderCreateTransaction.TransactionID;

                return TradingOperationResult.CreateSuccess(orderData.RequestId, transID);
            }
            catch (Exception e)
            {
                return TradingOperationResult.CreateError(orderData.RequestId, e.Message);
            }
        }

        /// <summary>
        /// Rebuilds a complete order body and replaces the order on the server; for take-profit,
        /// stop-loss and trailing orders whose order type changes, the old order is cancelled and a
        /// new one posted instead.
        /// </summary>
        public override TradingOperationResult ModifyOrder(ModifyOrderRequestParameters request)
        {
            if (!this.instruments.TryGetValue(request.SymbolId, out var instrumentoanda))
            {
                return TradingOperationResult.CreateError(request.RequestId, "Unknown symbol");
            }

            try
            {
                var placeOrderRequest = new PlaceOrderRequest();
                OandaV20Utils.CreateOrderRequest(request, placeOrderRequest, instrumentoanda.MinimumTradeSize);
                if (placeOrderRequest.Order == null)
                {
                    return TradingOperationResult.CreateError(request.RequestId,
                                                              "Incorrect order request parameters");
                }
                
                // Because SL/TP OANDA is modifyed vie PlaceOrder, it means:
                // - if OrderType same - just replace it
                // - else we need to cancel and place a new order
                if (placeOrderRequest.Order is CloseOrderRequestBase)
                {
                    // The existing order is fetched to compare its platform order type with the
                    // requested one; when the fetch returns nothing, the replace path is used.
                    var single = Rest.GetSingleOrder(this.httpClient
                        , request.Account.Id, request.OrderId, request.CancellationToken);
                    var existOrder = single?.Order;
                    if (existOrder != null && OandaV20Utils.GetOrderType(OandaV20Utils.GetEnumValue(existOrder.OrderType) ) != request.OrderTypeId)
                    {
                        // Cancel and post are two separate requests; if the post throws, the error
                        // is returned after the old order has already been cancelled.
                        Rest.CancelOrder(this.httpClient, request.Account.Id, request.OrderId, request.CancellationToken);
                        Rest.PostOrder(this.httpClient, request.Account.Id, placeOrderRequest, request.CancellationToken);
                    }
                    else
                    {
                        Rest.ReplaceOrderOrder(this.httpClient, request.Account.Id, placeOrderRequest, request.OrderId, request.CancellationToken);
                    }
                }
                else
                {
                    // Market, limit, stop and market-if-touched orders are always replaced in one
                    // request.
                    Rest.ReplaceOrderOrder(this.httpClient, request.Account.Id, placeOrderRequest, request.OrderId, request.CancellationToken);
                }

                return TradingOperationResult.CreateSuccess(request.RequestId);
            }
            catch (Exception e)
            {
                return TradingOperationResult.CreateError(request.RequestId, e.Message);
            }
        }

        public override TradingOperationResult CancelOrder(
            CancelOrderRequestParameters modifyData)
        {
            try
            {
                // The account and order ids come from the platform order; the result carries no
                // order id.
                Rest.CancelOrder(this.httpClient, modifyData.Order.Account.Id, modifyData.Order.Id, modifyData.CancellationToken);
                return TradingOperationResult.CreateSuccess(modifyData.RequestId);
            }
            catch (Exception e)
            {
                return TradingOperationResult.CreateError(modifyData.RequestId, e.Message);
            }
        }

        /// <summary>
        /// Closes part or all of one trade: lots are converted back to units, e.g. 3 lots with
        /// MinimumTradeSize 1000 closes 3000 units of the trade whose id is the position id.
        /// </summary>
        public override TradingOperationResult ClosePosition(
            ClosePositionRequestParameters positionInfo)
        {
            if (!this.instruments.TryGetValue(positionInfo.Position.Symbol.Id, out var instr))
            {
                return TradingOperationResult.CreateError(positionInfo.RequestId, "Unknown symbol");
            }
            
            try
            {
                var closeTradeRequest = new CloseTradeRequest
                {
                    Units = positionInfo.CloseQuantity * instr.MinimumTradeSize,
                };
                Rest.CancelTrade(this.httpClient, positionInfo.Position.Account.Id, positionInfo.Position.Id, closeTradeRequest, positionInfo.CancellationToken);
            }
            catch (Exception e)
            {
                return TradingOperationResult.CreateError(positionInfo.RequestId, e.Message);
            }

            return TradingOperationResult.CreateSuccess(positionInfo.RequestId);
        }

        /// <summary>
        /// Uses the latest cached trade state and returns null without a position id, without
        /// cached state, or for an account not stored in accountsSummaryOanda.
        /// </summary>
        public override PnL CalculatePnL(PnLRequestParameters parameters)
        {
            if (string.IsNullOrEmpty(parameters.PositionId))
            {
                return null;
            }

            if (!this.currentPositionState.TryGetValue(parameters.PositionId, out var positionState))
            {
                return null;
            }

            if (!this.accountsSummaryOanda.TryGetValue(parameters.Account.Id, out var account))
            {
                return null;
            }

            // The fee is never positive: financing of 0.8 or of -0.8 both give -0.8, so unrealized
            // P/L of 12.5 nets to 11.7, all in the account currency.
            double overnitefinancing = (-Math.Abs(positionState.Financing));

            return new PnL
                       {
                           GrossPnL = new PnLItem
                                          {
                                              Value = positionState.UnrealizedPL,
                                              AssetID = account.Currency
                                          },
                           Fee = new PnLItem
                                     {
                                         Value = overnitefinancing,
                                         AssetID = account.Currency
                                     },
                           NetPnL = new PnLItem
                                        {
                                            Value = positionState.UnrealizedPL + overnitefinancing,
                                            AssetID = account.Currency
                                        }
                       };
        }

        /// <summary>
        /// Records the subscription, then replays the last cached price at once so the subscriber
        /// need not wait for the next stream update: top of book as a DayBar and, when Level 2 is
        /// subscribed, the depth. Finally the day-bar creator builds a bar from history.
        /// </summary>
        public override void SubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            switch (parameters.SubscribeType)
            {
                case SubscribeQuoteType.Level1:
                    this.subscribedLevel1Instruments.Add(parameters.SymbolId);
                    break;
                case SubscribeQuoteType.Level2:
                    this.subscribedLevel2Instruments.Add(parameters.SymbolId);
                    break;
            }

            if (this.lastQuoteCache.TryGetValue(parameters.SymbolId, out var price))
            {
                // The DayBar needs both sides; a one-sided price still goes to ProcessLevel2Quote
                // below, which accepts a single side.
                if (price.Asks.Count > 0 && price.Bids.Count > 0)
                {
                    var ask = price.Asks[0];
                    var bid = price.Bids[0];

                    var message = new DayBar(parameters.SymbolId, price.Time)
                                      {
                                          Ask = ask.Price,
                                          AskSize = ask.Liquidity,
                                          Bid = bid.Price,
                                          BidSize = bid.Liquidity
                                      };
                    this.PushMessage(message);
                }

                this.ProcessLevel2Quote(price);
            }

            // Relies on OnConnected having created dayBarMessageCreator; this call has no null
            // check.
            this.dayBarMessageCreator.CreateDbFromHistory(parameters.SymbolId);
        }

        /// <summary>
        /// Removing a subscription only stops forwarding; the price stream keeps running for all
        /// instruments and lastQuoteCache keeps updating.
        /// </summary>
        public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
        {
            switch (parameters.SubscribeType)
            {
                case SubscribeQuoteType.Level1:
                    this.subscribedLevel1Instruments.Remove(parameters.SymbolId);
                    break;
                case SubscribeQuoteType.Level2:
                    this.subscribedLevel2Instruments.Remove(parameters.SymbolId);
                    break;
            }
        }

        /// <summary>
        /// Called for each streamed price. The cache is updated for every instrument, subscribed or
        /// not, so SubscribeSymbol can replay it; quote, depth and trailing-stop processing then
        /// apply their own subscription and cache checks.
        /// </summary>
        private void RateSessionOnDataReceived(Price price)
        {
            this.lastQuoteCache[price.InstrumentId] = price;
            this.ProcessQuote(price);
            this.ProcessLevel2Quote(price);
            this.UpdateTrailingOrder(price);
        }

        /// <summary>
        /// Handles every transaction from every account stream. Order-creation types build a
        /// MessageOpenOrder pushed at the end with a history copy; close-order types are also
        /// cached by trade, trailing ones by symbol; fills and cancels push their own messages
        /// directly. Any other transaction type passes through without effect.
        /// </summary>
        private void TransactionSessionOnDataReceived(Transaction transaction)
        {
            MessageOpenOrder order = null;
            var transactionTypeEnum = OandaV20Utils.GetEnumValue(transaction.TransactionType);

            switch (transactionTypeEnum)
            {
                case TransactionTypeEnum.MarketOrder:
                    // Market, limit, stop and market-if-touched orders follow one pattern: skipped
                    // when the instrument is not cached, id taken from the transaction id,
                    // quantity in lots, limit and market prices as Price and stop-type prices as
                    // TriggerPrice, then SL/TP copied from the transaction.
                    if (this.instruments.TryGetValue(transaction.InstrumentId, out InstrumentOanda marketorderInstr))
                    {
                        order = new MessageOpenOrder(marketorderInstr.Id)
                                    {
                                        OrderId = transaction.TransactionID,
                                        AccountId = transaction.AccountID,
                                        OrderTypeId = "Market",
                                        Side = OandaV20Utils.GetSide(transaction.Amount),
                                        TotalQuantity =
                                            Math.Abs(transaction.Amount / marketorderInstr.MinimumTradeSize),
                                        Price = transaction.Price,
                                        LastUpdateTime = transaction.Time,
                                        TimeInForce = OandaV20Utils.GetTiff(OandaV20Utils.GetEnumValue(transaction.TimeInForce)),
                                        ExpirationTime = transaction.GTDTime,
                                        Status = OrderStatus.Opened,
                                        OriginalStatus = transaction.TransactionType.ToString()
                                    };
                        OandaV20Utils.SetSLTP(transaction, marketorderInstr, order);
                    }

                    break;
                case TransactionTypeEnum.LimitOrder:
                    if (this.instruments.TryGetValue(transaction.InstrumentId, out InstrumentOanda limitorderInstr))
                    {
                        order = new MessageOpenOrder(limitorderInstr.Id)
                                    {
                                        OrderId = transaction.TransactionID,
                                        AccountId = transaction.AccountID,
                                        OrderTypeId = "Limit",
                                        Side = OandaV20Utils.GetSide(transaction.Amount),
                                        TotalQuantity =
                                            Math.Abs(transaction.Amount / limitorderInstr.MinimumTradeSize),
                                        Price = transaction.Price,
                                        LastUpdateTime = transaction.Time,
                                        TimeInForce = OandaV20Utils.GetTiff(OandaV20Utils.GetEnumValue(transaction.TimeInForce)),
                                        ExpirationTime = transaction.GTDTime,
                                        Status = OrderStatus.Opened,
                                        OriginalStatus = transaction.TransactionType.ToString()
                                    };
                        OandaV20Utils.SetSLTP(transaction, limitorderInstr, order);
                    }

                    break;
                case TransactionTypeEnum.StopOrder:
                    if (this.instruments.TryGetValue(transaction.InstrumentId, out InstrumentOanda stoporderInstr))
                    {
                        order = new MessageOpenOrder(stoporderInstr.Id)
                                    {
                                        OrderId = transaction.TransactionID,
                                        AccountId = transaction.AccountID,
                                        OrderTypeId = "Stop",
                                        Side = OandaV20Utils.GetSide(transaction.Amount),
                                        TotalQuantity =
                                            Math.Abs(transaction.Amount / stoporderInstr.MinimumTradeSize),
                                        TriggerPrice = transaction.Price,
                                        LastUpdateTime = transaction.Time,
                                        TimeInForce = OandaV20Utils.GetTiff(OandaV20Utils.GetEnumValue(transaction.TimeInForce)),
                                        ExpirationTime = transaction.GTDTime,
                                        Status = OrderStatus.Opened,
                                        OriginalStatus = transaction.TransactionType.ToString()
                                    };
                        OandaV20Utils.SetSLTP(transaction, stoporderInstr, order);
                    }

                    break;
                case TransactionTypeEnum.MarketIfTouchedOrder:
                    if (this.instruments.TryGetValue(transaction.InstrumentId, out InstrumentOanda mittouchorderInstr))
                    {
                        order = new MessageOpenOrder(mittouchorderInstr.Id)
                                    {
                                        OrderId = transaction.TransactionID,
                                        AccountId = transaction.AccountID,
                                        OrderTypeId = "MarketIfTouched",
                                        Side = OandaV20Utils.GetSide(transaction.Amount),
                                        TotalQuantity =
                                            Math.Abs(transaction.Amount / mittouchorderInstr.MinimumTradeSize),
                                        TriggerPrice = transaction.Price,
                                        LastUpdateTime = transaction.Time,
                                        TimeInForce = OandaV20Utils.GetTiff(OandaV20Utils.GetEnumValue(transaction.TimeInForce)),
                                        ExpirationTime = transaction.GTDTime,
                                        Status = OrderStatus.Opened,
                                        OriginalStatus = transaction.TransactionType.ToString()
                                    };
                        OandaV20Utils.SetSLTP(transaction, mittouchorderInstr, order);
                    }

                    break;
                case TransactionTypeEnum.TakeProfitOrder:
                    {
                        // We need to check is there is an instrument. This order, create by terminal, hat hi Instrument ID in transaction, But platform OANDA hi NO!!!
                        var insID = transaction.InstrumentId;
                        // When the transaction names a trade but no instrument, the trade is
                        // fetched to find the instrument and the remaining size; if the fetch
                        // yields no trade, the transaction is ignored. A take profit is shown as a
                        // Limit order at the transaction price.
                        TradeOanda trade1 = null;
                        if (!string.IsNullOrEmpty(transaction.TradeID) && string.IsNullOrEmpty(transaction.InstrumentId))
                        {
                            TradeIdResponce tradeResponce = Rest.GetSingleTrade(this.httpClient, transaction.AccountID, transaction.TradeID, CancellationToken.None);
                            var tradeIdResponce = tradeResponce?.Trade;
                            if (tradeIdResponce == null)
                            {
                                break;
                            }
                            trade1 = tradeIdResponce;
                            insID = trade1.InstrumentId;
                        }

                        if (this.instruments.TryGetValue(insID, out InstrumentOanda tpInstr))
                        {
                            order = new MessageOpenOrder(tpInstr.Id)
                                {
                                    OrderId = transaction.TransactionID,
                                    AccountId = transaction.AccountID,
                                    OrderTypeId = "Limit",
                                    Price = transaction.Price,
                                    LastUpdateTime = transaction.Time,
                                    TimeInForce = OandaV20Utils.GetTiff(OandaV20Utils.GetEnumValue(transaction.TimeInForce)),
                                    ExpirationTime = transaction.GTDTime,
                                    Status = OrderStatus.Opened,
                                    OriginalStatus = transaction.TransactionType.ToString(),
                                    PositionId = transaction.TradeID
                                };
                            // Quantity and the opposite side come only from a fetched trade; when
                            // the transaction already carried an instrument they stay unset.
                            if (trade1 != null)
                            {
                                order.PositionId = transaction.TradeID;
                                order.TotalQuantity = Math.Abs(trade1.CurrentUnits / tpInstr.MinimumTradeSize);
                                order.Side = OandaV20Utils.GetSide(-trade1.CurrentUnits); // Reverse side of position
                            }
                            // Cached under its trade id so later fills that reduce the trade can
                            // resize and re-push it.
                            this.CacheCloseOrder(order);
                        }
                    }

                    break;
                case TransactionTypeEnum.StopLossOrder:
                    {
                        // We need to check is there is an instrument. This order, create by terminal, hat hi Instrument ID in transaction, But platform OANDA hi NO!!!
                        var insID = transaction.InstrumentId;
                        // Same lookup as for take profit; a stop loss is shown as a Stop order
                        // whose price is the trigger.
                        TradeOanda trade1 = null;
                        if (!string.IsNullOrEmpty(transaction.TradeID) && string.IsNullOrEmpty(transaction.InstrumentId))
                        {
                            TradeIdResponce tradeResponce = Rest.GetSingleTrade(this.httpClient, transaction.AccountID, transaction.TradeID,
                                                                CancellationToken.None);
                            var tradeIdResponce = tradeResponce?.Trade;
                            if (tradeIdResponce == null)
                            {
                                break;
                            }
                            trade1 = tradeIdResponce;
                            insID = trade1.InstrumentId;
                        }

                        if (this.instruments.TryGetValue(insID, out InstrumentOanda slInstr))
                        {
                            order = new MessageOpenOrder(slInstr.Id)
                                {
                                    OrderId = transaction.TransactionID,
                                    AccountId = transaction.AccountID,
                                    OrderTypeId = "Stop",
                                    TriggerPrice = transaction.Price,
                                    LastUpdateTime = transaction.Time,
                                    TimeInForce = OandaV20Utils.GetTiff(OandaV20Utils.GetEnumValue(transaction.TimeInForce)),
                                    ExpirationTime = transaction.GTDTime,
                                    Status = OrderStatus.Opened,
                                    OriginalStatus = transaction.TransactionType.ToString(),
                                    PositionId = transaction.TradeID
                                };
                            if (trade1 != null)
                            {
                                order.PositionId = transaction.TradeID;
                                order.TotalQuantity = Math.Abs(trade1.CurrentUnits / slInstr.MinimumTradeSize);
                                order.Side = OandaV20Utils.GetSide(-trade1.CurrentUnits); // Reverse side of position
                            }
                            this.CacheCloseOrder(order);
                        }
                    }

                    break;
                case TransactionTypeEnum.TrailingStopLossOrder:
                    {
                        // We need to check is there is an instrument. This order, create by terminal, hat hi Instrument ID in transaction, But platform OANDA hi NO!!!
                        var insID = transaction.InstrumentId;
                        // Same lookup again; the creation transaction gives no trail distance or
                        // current trigger, so the order itself is fetched below to fill them.
                        TradeOanda trade1 = null;
                        if (!string.IsNullOrEmpty(transaction.TradeID) && string.IsNullOrEmpty(transaction.InstrumentId))
                        {
                            TradeIdResponce tradeResponce = Rest.GetSingleTrade(this.httpClient, transaction.AccountID, transaction.TradeID,
                                CancellationToken.None);
                            var tradeIdResponce = tradeResponce?.Trade;
                            if (tradeIdResponce == null)
                            {
                                break;
                            }
                            trade1 = tradeIdResponce;
                            insID = trade1.InstrumentId;
                        }

                        if (this.instruments.TryGetValue(insID, out InstrumentOanda trlStopInstr))
                        {
                            order = new MessageOpenOrder(trlStopInstr.Id)
                                {
                                    OrderId = transaction.TransactionID,
                                    AccountId = transaction.AccountID,
                                    OrderTypeId = "Tr.stop",
                                    TimeInForce = OandaV20Utils.GetTiff(OandaV20Utils.GetEnumValue(transaction.TimeInForce)),
                                    ExpirationTime = transaction.GTDTime,
                                    Status = OrderStatus.Opened,
                                    OriginalStatus = transaction.TransactionType.ToString(),
                                    PositionId = transaction.TradeID,
                                    LastUpdateTime = transaction.Time
                                };
                            if (trade1 != null)
                            {
                                order.PositionId = transaction.TradeID;
                                order.TotalQuantity = Math.Abs(trade1.CurrentUnits / trlStopInstr.MinimumTradeSize);
                                order.Side = OandaV20Utils.GetSide(-trade1.CurrentUnits); // Reverse side of position
                            }

                            // If the fetch returns nothing, the order is cached with zero offset
                            // and trigger; UpdateTrailingOrder then sets a trigger from the first
                            // price, because a zero trigger accepts any non-zero value.
                            OrderOanda single = Rest.GetSingleOrder(this.httpClient, transaction.AccountID, order.OrderId, CancellationToken.None)?.Order;
                            if (single != null)
                            {
                                // Converts the price distance to ticks, e.g. 0.0020 / 0.00001 =
                                // 200, and takes the server's current trailing value as trigger.
                                order.TrailOffset = (double)(((decimal)single.Distance) / ((decimal)trlStopInstr.TickSize));
                                order.TriggerPrice = single.TrailingStopValue;
                            }
                            this.AddTrailingOrderToCache(order);
                            this.CacheCloseOrder(order);
                        }
                    }

                    break;
                case TransactionTypeEnum.OrderFill:
                    if (this.instruments.TryGetValue(transaction.InstrumentId, out InstrumentOanda orderfillInstr))
                    {
                        // The filled order is first removed from the open list, then its details
                        // are fetched; fetch failures are ignored and lead to the fallback entry
                        // below.
                        var orderCancelation = new MessageCloseOrder() { OrderId = transaction.OrderID, };
                        this.PushMessage(orderCancelation);
                        OrderOanda order1 = null;
                        try
                        {
                            order1 = Rest.GetSingleOrder(this.httpClient, transaction.AccountID, transaction.OrderID, CancellationToken.None)?.Order;
                        }
                        catch
                        {
                            // ignored
                        }

                        MessageOrderHistory orderHistory;
                        if (order1 != null)
                        {
                            // Orders without a price, such as market orders, take the fill price.
                            var price = order1.Price != 0 ? order1.Price : transaction.Price;
                            // FilledQuantity keeps the sign of the filled units, while
                            // TotalQuantity uses the order's absolute amount or, when that is
                            // zero, the absolute fill in lots.
                            orderHistory = new MessageOrderHistory(orderfillInstr.Id)
                                        {
                                            OrderId = order1.Id,
                                            AccountId = transaction.AccountID,
                                            FilledQuantity = transaction.Amount / orderfillInstr.MinimumTradeSize,
                                            OrderTypeId = OandaV20Utils.GetOrderType(OandaV20Utils.GetEnumValue(order1.OrderType)),
                                            Side = OandaV20Utils.GetSide(order1.Amount),
                                            TotalQuantity = order1.Amount != 0
                                                                ? Math.Abs(order1.Amount)
                                                                : Math.Abs(transaction.Amount / orderfillInstr.MinimumTradeSize),
                                            TimeInForce = OandaV20Utils.GetTiff(OandaV20Utils.GetEnumValue(order1.TimeInForce)),
                                            ExpirationTime = order1.GTDTime,
                                            LastUpdateTime = transaction.Time,
                                            Status = OrderStatus.Filled,
                                            OriginalStatus = transaction.TransactionType.ToString()
                                        };
                            // Trailing stops show their current trail value as trigger, Stop-typed
                            // orders their price as trigger, and all others their price as limit
                            // price.
                            if (OandaV20Utils.GetEnumValue(order1.OrderType) == OrderTypeOanda.TrailingStopLoss)
                            {
                                orderHistory.TriggerPrice = order1.TrailingStopValue;
                            }
                            else if (orderHistory.OrderTypeId == "Stop")
                            {
                                orderHistory.TriggerPrice = price;
                            }
                            else
                            {
                                orderHistory.Price = price;
                            }

                            // A position id is set only when the fill closed exactly one trade.
                            if (transaction.tradesClosed != null && transaction.tradesClosed.Count == 1)
                            {
                                orderHistory.PositionId = transaction.tradesClosed[0].TradeId;
                            }
                        }
                        else
                        {
                            // Without order details the fill is reported as a Market order at the
                            // fill price, with position id only for a single closed trade.
                            orderHistory = new MessageOrderHistory(orderfillInstr.Id)
                                        {
                                            OrderId = transaction.OrderID,
                                            OrderTypeId = "Market",
                                            AccountId = transaction.AccountID,
                                            FilledQuantity = transaction.Amount / orderfillInstr.MinimumTradeSize,
                                            Status = OrderStatus.Filled,
                                            OriginalStatus = transaction.TransactionType.ToString(),
                                            TotalQuantity = transaction.Amount / orderfillInstr.MinimumTradeSize,
                                            Price = transaction.Price,
                                            PositionId = transaction.tradesClosed != null
                                                             && transaction.tradesClosed.Count == 1
                                                             ? transaction.tradesClosed[0].TradeId
                                                             : null,
                                            LastUpdateTime = transaction.Time
                                        };
                        }

                        this.PushMessage(orderHistory);
                        // A newly opened trade is pushed as a new position at the fill price and
                        // time.
                        if (transaction.TradeOpened != null)
                        {
                            var position = new MessageOpenPosition(orderfillInstr.Id)
                                               {
                                                   AccountId = transaction.AccountID,
                                                   PositionId = transaction.TradeOpened.TradeId,
                                                   OpenPrice = transaction.Price,
                                                   Quantity = Math.Abs(
                                                       transaction.TradeOpened.Amount
                                                       / orderfillInstr.MinimumTradeSize),
                                                   Side = OandaV20Utils.GetSide(transaction.TradeOpened.Amount),
                                                   OpenTime = transaction.Time
                                               };
                            this.PushMessage(position);
                        }

                        // A partly reduced trade is fetched again so the pushed position carries
                        // its remaining units, e.g. 5000 units reduced by 2000 shows 3000 lots at
                        // minimum 1.
                        if (transaction.tradeReduced != null)
                        {
                            TradeIdResponce tradeIdResponce = Rest.GetSingleTrade(this.httpClient, transaction.AccountID,
                                                                      transaction.tradeReduced.TradeId,
                                                                      CancellationToken.None);
                            var tradeReduced = tradeIdResponce?.Trade;
                            if (tradeReduced != null)
                            {
                                var position = new MessageOpenPosition(orderfillInstr.Id)
                                                   {
                                                       AccountId = transaction.AccountID,
                                                       PositionId = tradeReduced.Id,
                                                       OpenPrice = tradeReduced.Price,
                                                       Quantity = Math.Abs(
                                                                                  tradeReduced.CurrentUnits
                                                                                  / orderfillInstr.MinimumTradeSize),
                                                       Side = OandaV20Utils.GetSide(tradeReduced.CurrentUnits),
                                                       OpenTime = tradeReduced.OpenTime
                                                   };
                                this.PushMessage(position);

                                // Due to OANDA has one, smae position for one symbol, we neet to change quantity of existing orders
                                if (this.closeOrdersCache.TryGetValue(transaction.tradeReduced.TradeId, out var existOrders))
                                {
                                    // Close orders cached for that trade are resized to the new
                                    // position quantity and pushed again.
                                    foreach (var existOrder in existOrders.Values)
                                    {
                                        existOrder.TotalQuantity = position.Quantity;
                                        this.PushMessage(existOrder);
                                    }
                                }
                            }
                        }

                        // Every fully closed trade gets its own close-position message.
                        if (transaction.tradesClosed != null)
                        {
                            foreach (var tradeReduce in transaction.tradesClosed)
                            {
                                var positionClose = new MessageClosePosition() { PositionId = tradeReduce.TradeId, };
                                this.PushMessage(positionClose);
                            }
                        }

                        // When the order was fetched, the trade gets its platform order type
                        // instead of what GenerateTrade left.
                        var trade = this.GenerateTrade(transaction);
                        if (trade != null)
                        {
                            if (order1 != null)
                            {
                                trade.OrderTypeId = OandaV20Utils.GetOrderType(OandaV20Utils.GetEnumValue(order1.OrderType));
                            }

                            this.PushMessage(trade);

                            // The filled order leaves trailing tracking only when a trade message
                            // was produced.
                            if (this.trailingStopOrders.TryGetValue(orderfillInstr.Id, out var idMsgs))
                            {
                                idMsgs.TryRemove(orderHistory.OrderId, out MessageOpenOrder _);
                            }
                        }
                    }

                    break;
                case TransactionTypeEnum.OrderCancel:
                    {
                        // Removes the order from the open list, from every cached position, and
                        // from trailing tracking, then builds a Cancelled history entry from the
                        // fetched order.
                        MessageCloseOrder orderCancelation = new MessageCloseOrder() { OrderId = transaction.OrderID, };
                        this.PushMessage(orderCancelation);

                        // Senseless to proccess ALL pending orders, lets remove one
                        foreach (KeyValuePair<string, ConcurrentDictionary<string, MessageOpenOrder>> existOrders in this.closeOrdersCache)
                        {
                            // Enumerating a ConcurrentDictionary while removing from it is
                            // allowed; a position left with no close orders is removed as well.
                            var orders = existOrders.Value;
                            orders.TryRemove(transaction.OrderID, out MessageOpenOrder _);
                            // if there are not more orders, remove dic(position)
                            if (orders.IsEmpty)
                            {
                                this.closeOrdersCache.TryRemove(existOrders.Key, out var _);
                            }
                        }

                        // Retrieve order history. For that we need instrument
                        OrderOanda single = null;
                        try
                        {
                            single = Rest.GetSingleOrder(this.httpClient, transaction.AccountID, transaction.OrderID, CancellationToken.None)?.Order;
                        }
                        catch (Exception ex)
                        {
                            Core.Instance.Loggers.Log(ex);
                        }

                        // When the order has no instrument but names a trade, the trade is fetched
                        // for it; errors in either lookup are logged and leave the instrument
                        // unknown, in which case no history entry is pushed.
                        var insID = single?.InstrumentId;
                        // if there isn't any transaction, lets take instrument from TradeID
                        if (string.IsNullOrEmpty(insID) && single != null && !string.IsNullOrEmpty(single.TradeID))
                        {
                            try
                            {
                                TradeIdResponce tradeResponce = Rest.GetSingleTrade(this.httpClient, transaction.AccountID, single.TradeID, CancellationToken.None);
                                TradeOanda trade = tradeResponce?.Trade;
                                insID = trade.InstrumentId;
                            }
                            catch (Exception ex)
                            {
                                Core.Instance.Loggers.Log(ex);
                            }
                        }

                        // Only a known, cached instrument leads to trailing cleanup and a history
                        // message.
                        if (!string.IsNullOrEmpty(insID) && this.instruments.TryGetValue(insID, out InstrumentOanda insterument))
                        {
                            // Remove 'trailing' order
                            if (this.trailingStopOrders.TryGetValue(insterument.Id, out ConcurrentDictionary<string, MessageOpenOrder> idMsgs))
                            {
                                idMsgs.TryRemove(transaction.OrderID, out MessageOpenOrder _);
                            }

                            MessageOrderHistory order1;
                            // With the fetched order the entry carries its id, type and trade;
                            // without it the entry is built from the transaction alone and has no
                            // order id or order type.
                            if (single != null)
                            {
                                // TotalQuantity must be set from position
                                double totalQuantity = single.Amount / insterument.MinimumTradeSize;
                                if (!string.IsNullOrEmpty(single.TradeID))
                                {
                                    this.closeOrdersCache.TryGetValue(single.TradeID, out ConcurrentDictionary<string, MessageOpenOrder> idPositionMsgs);
                                    if (idPositionMsgs != null && idPositionMsgs.TryGetValue(transaction.OrderID, out MessageOpenOrder pendingOpenOrder))
                                    {
                                        totalQuantity = pendingOpenOrder.TotalQuantity;
                                    }
                                }
                                order1 = new MessageOrderHistory(insterument.Id)
                                             {
                                                 OrderId = single.Id,
                                                 AccountId = transaction.AccountID,
                                                 OrderTypeId = OandaV20Utils.GetOrderType(OandaV20Utils.GetEnumValue(single.OrderType)),
                                                 Side = OandaV20Utils.GetSide(single.Amount),
                                                 TotalQuantity = Math.Abs(totalQuantity),
                                                 TimeInForce = OandaV20Utils.GetTiff(OandaV20Utils.GetEnumValue(single.TimeInForce)),
                                                 ExpirationTime = single.GTDTime,
                                                 LastUpdateTime = transaction.Time,
                                                 Status = OrderStatus.Cancelled,
                                                 OriginalStatus = transaction.TransactionType.ToString(),
                                                 PositionId = single.TradeID
                                             };

                                // Set proper price
                                if( OandaV20Utils.GetEnumValue(single.OrderType) == OrderTypeOanda.TrailingStopLoss)
                                {
                                    // Trailing stops show their trail value as trigger, Stop
                                    // orders their price as trigger, and others their price as
                                    // Price.
                                    order1.TriggerPrice = single.TrailingStopValue;
                                }
                                else if (order1.OrderTypeId == "Stop")
                                {
                                    order1.TriggerPrice = single.Price;
                                }
                                else
                                {
                                    order1.Price = single.Price;
                                }
                            }
                            else
                            {
                                //Something going wrong, we do not have enought data for this message'
                                order1 = new MessageOrderHistory(insterument.Id)
                                {
                                    AccountId = transaction.AccountID,
                                    Side = OandaV20Utils.GetSide(transaction.Amount),
                                    TotalQuantity = Math.Abs(transaction.Amount / insterument.MinimumTradeSize),
                                    Price = transaction.Price,
                                    TimeInForce = OandaV20Utils.GetTiff(OandaV20Utils.GetEnumValue(transaction.TimeInForce)),
                                    ExpirationTime = transaction.GTDTime,
                                    LastUpdateTime = transaction.Time,
                                    Status = OrderStatus.Cancelled,
                                    OriginalStatus = transaction.TransactionType.ToString()
                                };

                            }

                            this.PushMessage(order1);
                        }
                    }

                    break;
            }

            if (order != null)
            {
                // The same object is pushed as an open order and then wrapped in a history
                // message.
                this.PushMessage(order);
                // Orders without price get NaN for the history message
                if ( order.Price == 0)
                {
                    // Zero means the order had no price; the history message built next shows NaN
                    // instead.
                    order.Price = double.NaN;
                }

                var history = new MessageOrderHistory(order);
                this.PushMessage(history);
            }
        }

        // close orders cached by position
        private void CacheCloseOrder(MessageOpenOrder order)
        {
            // Two-level cache keyed by position (trade) id, then order id; a later call for the
            // same order replaces the stored message.
            if (!this.closeOrdersCache.TryGetValue(order.PositionId, out ConcurrentDictionary<string, MessageOpenOrder> cache))
            {
                cache = new ConcurrentDictionary<string, MessageOpenOrder>();
                this.closeOrdersCache[order.PositionId] = cache;
            }
            cache[order.OrderId] = order;
        }

        private void ProcessQuote(Price price)
        {
            // Level 1 only: needs a subscription, both sides and a cached instrument.
            if (!this.subscribedLevel1Instruments.Contains(price.InstrumentId))
            {
                return;
            }

            // ignoring if there are no bid or ask prices.
            if (!price.Asks.Any())
            {
                return;
            }

            if (!price.Bids.Any())
            {
                return;
            }
            
            if (!this.instruments.TryGetValue(price.InstrumentId, out InstrumentOanda instrum))
            {
                return;
            }

            var bid = price.Bids[0].Price;
            // Sizes are converted to lots, e.g. liquidity 1000000 with MinimumTradeSize 1000 gives
            // 1000 lots.
            var bidSize = (double)price.Bids[0].Liquidity / instrum.MinimumTradeSize;
            var ask = price.Asks[0].Price;
            var askSize = (double)price.Asks[0].Liquidity / instrum.MinimumTradeSize;

            var quote = new Quote(price.InstrumentId, bid, bidSize, ask, askSize, price.Time);
            this.PushMessage(quote);

            // Null until OnConnected finishes, while prices can already arrive; the creator's
            // result is pushed only when it returns a bar.
            if (this.dayBarMessageCreator != null)
            {
                var dayBar = this.dayBarMessageCreator.ProcessQuote(quote);
                if (dayBar != null)
                {
                    this.PushMessage(dayBar);
                }
            }
        }

        /// <summary>
        /// Builds a depth snapshot from every price bucket; one side may be empty.
        /// </summary>
        private void ProcessLevel2Quote(Price price)
        {
            if (!this.subscribedLevel2Instruments.Contains(price.InstrumentId))
            {
                return;
            }

            if (!price.Bids.Any() && !price.Asks.Any())
            {
                return;
            }

            if (!this.instruments.TryGetValue(price.InstrumentId, out InstrumentOanda instrum))
            {
                return;
            }

            // The snapshot and each level are stamped with the current platform time, not the
            // price's own time.
            var quote = new DOMQuote(price.InstrumentId, Core.Instance.TimeUtils.DateTimeUtcNow);
            for (int i = 0; i < price.Asks.Count; i++)
            {
                PriceBucket priceBucket = price.Asks[i];
                // Each level gets a synthetic market-maker id MMID_ plus its index, so the first
                // ask is MMID_0; sizes are in lots as in ProcessQuote.
                quote.Asks.Add(new Level2Quote(QuotePriceType.Ask, price.InstrumentId, $"MMID_{i}", priceBucket.Price, (double)priceBucket.Liquidity / instrum.MinimumTradeSize, Core.Instance.TimeUtils.DateTimeUtcNow));
            }

            for (int i = 0; i < price.Bids.Count; i++)
            {
                PriceBucket priceBucket = price.Bids[i];
                quote.Bids.Add(new Level2Quote(QuotePriceType.Bid, price.InstrumentId, $"MMID_{i}", priceBucket.Price, (double)priceBucket.Liquidity / instrum.MinimumTradeSize, Core.Instance.TimeUtils.DateTimeUtcNow));
            }

            this.PushMessage(quote);
        }

        private void AddTrailingOrderToCache(MessageOpenOrder oom)
        {
            // Keyed by symbol, then order id, so UpdateTrailingOrder finds all trailing orders of
            // an instrument from one price.
            if (!this.trailingStopOrders.TryGetValue(oom.SymbolId, out ConcurrentDictionary<string, MessageOpenOrder> cache))
            {
                cache = new ConcurrentDictionary<string, MessageOpenOrder>();
                this.trailingStopOrders[oom.SymbolId] = cache;
            }
            cache[oom.OrderId] = oom;
        }

        /// <summary>
        /// Moves cached trailing triggers locally with each price, only in the protective
        /// direction, and pushes each order whose trigger moved.
        /// </summary>
        private void UpdateTrailingOrder(Price price)
        {
            if (!this.trailingStopOrders.TryGetValue(price.InstrumentId, out ConcurrentDictionary<string, MessageOpenOrder> idMsgs))
            {
                return;
            }

            if (!this.instruments.TryGetValue(price.InstrumentId, out InstrumentOanda instrument))
            {
                return;
            }

            foreach (MessageOpenOrder oom in idMsgs.Values)
            {
                switch (oom.Side)
                {
                    case Side.Buy:
                    {
                        // An empty ask side returns from the whole method, so the remaining
                        // trailing orders of this instrument wait for the next price.
                        if (!price.Asks.Any())
                        {
                            return;
                        }

                        var ask = price.Asks[0];
                        // Buy (closing a short): ask 1.1000 plus 500 ticks of 0.00001 gives
                        // 1.1050, kept only if lower than the current trigger.
                        var newTriggerPrice = ask.Price + (double)(((decimal)oom.TrailOffset) * ((decimal)instrument.TickSize));
                        // A zero trigger means none is known yet and accepts any non-zero value.
                        if (newTriggerPrice < oom.TriggerPrice || (oom.TriggerPrice == 0 && newTriggerPrice != 0))
                        {
                            oom.TriggerPrice = newTriggerPrice;
                            this.PushMessage(oom);
                        }
                        break;
                    }
                    case Side.Sell:
                    {
                        if (!price.Bids.Any())
                        {
                            return;
                        }

                        var bid = price.Bids[0];
                        // Sell (closing a long): bid 1.1000 minus 500 ticks of 0.00001 gives
                        // 1.0950, kept only if higher than the current trigger.
                        var newTriggerPrice = bid.Price - (double)(((decimal)oom.TrailOffset) * (decimal)instrument.TickSize);
                        if (newTriggerPrice > oom.TriggerPrice || (oom.TriggerPrice == 0 && newTriggerPrice != 0))
                        {
                            oom.TriggerPrice = newTriggerPrice;
                            this.PushMessage(oom);
                        }
                        break;
                    }
                    // An order with any other side also ends processing for this price.
                    default:
                        return;
                }
            }
        }

        /// <summary>
        /// Runs until its token is cancelled: refreshes every account, starts a day-bar check and
        /// waits 500 ms. Errors in a pass are logged and the loop continues; a cancel during the
        /// delay ends it by throwing OperationCanceledException out of the task.
        /// </summary>
        private void RecalculateAll(CancellationToken token)
        {
            while (true)
            {
                if (token.IsCancellationRequested)
                {
                    return;
                }

                try
                {
                    this.TimerUpdateAccounts(token);
                    // Started on the thread pool without waiting, so a slow check does not delay
                    // the next refresh; the null-conditional covers the time before the creator
                    // exists.
                    Task.Factory.StartNew(() => this.dayBarMessageCreator?.CheckIfNeedUpdate(), token);
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex);
                }

                Task.Delay(500, token).Wait(token);
            }
        }

        /// <summary>
        /// For each account it requests state changes since the account's last transaction id,
        /// stores each trade state in currentPositionState, reloads the summary and pushes a
        /// refreshed MessageAccount. Cancellation is checked between every request.
        /// </summary>
        private void TimerUpdateAccounts(CancellationToken token)
        {
            foreach (var account in this.accountsSummaryOanda.Values)
            {
                if (token.IsCancellationRequested)
                {
                    return;
                }

                AccountChangesResponce changes = Rest.GetAccountState(this.httpClient, account.Id, account.LastTransactionId.ToString(),
                    token); // we need id's only
                if (token.IsCancellationRequested)
                {
                    return;
                }

                foreach (CalculatedTradeState position in changes.State.trades)
                {
                    if (token.IsCancellationRequested)
                    {
                        return;
                    }

                    // A state with zero financing keeps the previously stored value, so the fee
                    // seeded by GetPositions or an earlier pass is not lost.
                    if (position.Financing == 0 && this.currentPositionState.TryGetValue(position.TradeId, out CalculatedTradeState oldPos))
                    {
                        position.Financing = oldPos.Financing; // fix financing
                    }

                    // The whole state object replaces the old one and carries the UnrealizedPL
                    // that CalculatePnL reads.
                    this.currentPositionState[position.TradeId] = position;
                }

                if (token.IsCancellationRequested)
                {
                    return;
                }

                var accountDetails = Rest.GetAccountSummary(this.httpClient, account.Id, token);
                // The next pass reads LastTransactionId from this new summary.
                this.accountsSummaryOanda[accountDetails.Account.Id] = accountDetails.Account;

                // Name and currency come from the summary held at the start of this pass; balance
                // and netting type from the one just loaded.
                var accInfo = new MessageAccount
                                  {
                                      AccountId = account.Id,
                                      AccountName = account.Name,
                                      AssetId = account.Currency,
                                      Balance = accountDetails.Account.Balance,
                                      NettingType =
                                          accountDetails.Account.AllowHedging
                                              ? NettingType.Gross
                                              : NettingType.Net
                                  };
                OandaV20Utils.FillAccountAditionalInfo(accInfo, changes.State, accountDetails.Account);
                this.PushMessage(accInfo);
            }
        }

        /// <summary>
        /// Maps a fill to a trade; null when the instrument or account is not cached or no units
        /// moved.
        /// </summary>
        private MessageTrade GenerateTrade(Transaction transaction)
        {
            if (!this.instruments.TryGetValue(transaction.InstrumentId, out var instr))
            {
                return null;
            }

            if (!this.accountsSummaryOanda.TryGetValue(transaction.AccountID, out var account))
            {
                return null;
            }

            // Fees are financing minus commission: financing -0.5 and commission 0.3 give -0.8,
            // and P/L of 10 then nets to 9.2.
            double fees = (transaction.Financing - transaction.Commission);
            var msgTrad = new MessageTrade
            {
                AccountId = transaction.AccountID,
                SymbolId = instr.Id,
                TradeId = transaction.TransactionID,
                OrderId = transaction.OrderID,
                Price = transaction.Price,
                Side = OandaV20Utils.GetSide(transaction.Amount),
                DateTime = transaction.Time,
                GrossPnl = new PnLItem { Value = transaction.Pl, AssetID = account.Currency },
                NetPnl = new PnLItem { Value = (transaction.Pl + fees), AssetID = account.Currency },
                Fee = new PnLItem { Value = fees, AssetID = account.Currency }
            };

            // Sums all moved units: a fill closing a 1000-unit trade and opening 500 units the
            // other way totals 1500 units, which is 1500 lots at minimum 1.
            double totalAmount = 0;
            if (transaction.tradesClosed != null)
            {
                foreach (var tr in transaction.tradesClosed)
                {
                    totalAmount += Math.Abs(tr.Amount);
                    // PositionId ends as the last one assigned, so an opened trade wins over a
                    // reduced one, which wins over closed ones.
                    msgTrad.PositionId = tr.TradeId;
                }
            }

            if (transaction.tradeReduced != null)
            {
                totalAmount += Math.Abs(transaction.tradeReduced.Amount);
                msgTrad.PositionId = transaction.tradeReduced.TradeId;
            }

            if (transaction.TradeOpened != null)
            {
                msgTrad.PositionId = transaction.TradeOpened.TradeId;
                totalAmount += Math.Abs(transaction.TradeOpened.Amount);
            }

            if (totalAmount == 0)
            {
                return null;
            }

            msgTrad.Quantity = (totalAmount / instr.MinimumTradeSize);
            return msgTrad;
        }

        public override IList<MessageReportType> GetReportsMetaData(CancellationToken token)
        {
            var reports = new List<MessageReportType>
                              {
                                  new()
                                      {
                                          // The single report type has id 0, which GenerateReport
                                          // checks; the setting names Account, From and To are
                                          // read back by name.
                                          Id = 0,
                                          Name = "Transaction history report",
                                          Parameters = new List<SettingItem>
                                                             {
                                                                 new SettingItemAccount("Account", null),
                                                                 new SettingItemDateTime("From", default(DateTime)),
                                                                 new SettingItemDateTime("To", default(DateTime))
                                                             }
                                      },
                              };
            return reports;
        }

        public override Report GenerateReport(ReportRequestParameters reportRequestParameters)
        {
            if (reportRequestParameters.ReportType.Id != 0)
            {
                return null;
            }
            // Other ids return null. The casts assume the settings hold an Account and two
            // DateTime values, as declared in GetReportsMetaData.
            var accountId = ((Account)reportRequestParameters.ReportType.Settings.GetItemByName("Account")
                .Value)?.Id;
            var beginDateTime = (DateTime)reportRequestParameters.ReportType.Settings.GetItemByName("From").Value;
            var endDateTime = (DateTime)reportRequestParameters.ReportType.Settings.GetItemByName("To").Value;

            return this.GenerateTransactionHistoryReport(accountId, beginDateTime, endDateTime, reportRequestParameters.CancellationToken);
        }

        private Report GenerateTransactionHistoryReport(string accountId, DateTime from,
            DateTime to, CancellationToken cancellationToken)
        {
            // Every transaction type is fetched (null filter), page by page with 1000 as the
            // page-size argument, and each becomes one report row.
            Transaction[] transactions = Rest.GetTransactionsPage(this.httpClient, accountId, from, to, 1000, null, cancellationToken).Pages
                                             .SelectMany(p => Rest.GetTransactions(this.httpClient, p, cancellationToken).Transactions).ToArray();

            var report = new Report();
            report.AddColumn("Date/Time", ComparingType.DateTime);
            report.AddColumn("Type", ComparingType.String);
            report.AddColumn("Order id", ComparingType.String);
            report.AddColumn("Balance", ComparingType.Double);
            report.AddColumn("Financing", ComparingType.Double);
            report.AddColumn("Account id", ComparingType.String);
            report.AddColumn("Instrument", ComparingType.String);
            report.AddColumn("Amount", ComparingType.Double, ColouringModes.Positive);
            report.AddColumn("Side", ComparingType.String);
            report.AddColumn("P/L", ComparingType.Double, ColouringModes.Positive);
            report.AddColumn("Price", ComparingType.Double);
            report.AddColumn("Reason", ComparingType.String);
            report.AddColumn("TIF", ComparingType.String);
            report.AddColumn("Stop loss", ComparingType.Double);
            report.AddColumn("Take profit", ComparingType.Double);
            report.AddColumn("Tr.stop", ComparingType.Double);
            report.AddColumn("Expire datetime", ComparingType.DateTime);

            foreach (var transaction in transactions)
            {
                InstrumentOanda instrument = null;
                if (!string.IsNullOrEmpty(transaction.InstrumentId))
                {
                    this.instruments.TryGetValue(transaction.InstrumentId, out instrument);
                }

                // Realized P/L is the sum over closed trades and null when none closed, e.g.
                // closed trades of 4.5 and -1.5 show 3.
                var profitLoss =
                    transaction.tradesClosed?.Count > 0
                        ? transaction.tradesClosed.Select(t => t.RealizedPL).Sum()
                        : (double?)null;

                var row = new ReportRow();
                // Volume is in lots when the instrument is cached, otherwise in raw units.
                var volume = transaction.Amount;
                if (instrument != null)
                {
                    volume /= instrument.MinimumTradeSize;
                }

                row.AddCell(transaction.Time, new DateTimeFormattingDescription(transaction.Time));
                row.AddCell(transaction.TransactionType.ToString(), null);
                row.AddCell(transaction.OrderID ?? transaction.TransactionID, null);
                // Numeric cells show empty text for zero while keeping the number as the sortable
                // value.
                row.AddCell(transaction.AccountBalance != 0 ? transaction.AccountBalance.ToString() : string.Empty, transaction.AccountBalance, new PriceFormattingDescription(transaction.AccountBalance, transaction.InstrumentId));
                row.AddCell(transaction.Financing != 0 ? transaction.Financing.ToString() : string.Empty, transaction.Financing, new PriceFormattingDescription(transaction.Financing, transaction.InstrumentId));
                row.AddCell(transaction.AccountID, null);
                row.AddCell(instrument?.Name ?? transaction.InstrumentId ?? string.Empty, null);
                row.AddCell(volume != 0 ? volume.ToString() : string.Empty, volume, new VolumeFormattingDescription(volume, transaction.InstrumentId));
                // Side follows the sign of the units and is empty for zero.
                row.AddCell(transaction.Amount != 0 ? (transaction.Amount > 0 ? Side.Buy : Side.Sell).ToString() : string.Empty, null);
                row.AddCell(profitLoss != null ? profitLoss.ToString() : string.Empty, profitLoss ?? 0, new PnLFormattingDescriptionOanda(transaction.AccountID, profitLoss??0));
                row.AddCell(transaction.Price != 0 ? transaction.Price.ToString() : string.Empty, transaction.Price, new PriceFormattingDescription(transaction.Price, transaction.InstrumentId));
                row.AddCell(transaction.Reason, null);
                row.AddCell(transaction.TimeInForce, null);
                row.AddCell(transaction.StopLossOnFill != null ? transaction.StopLossOnFill.Price.ToString() : string.Empty, transaction.StopLossOnFill != null ? transaction.StopLossOnFill.Price : 0, null);
                row.AddCell(transaction.TakeProfitOnFill != null
                    ? transaction.TakeProfitOnFill.Price.ToString()
                    : string.Empty, transaction.TakeProfitOnFill != null ? transaction.TakeProfitOnFill.Price : 0, null);
                row.AddCell(transaction.TrailingStopLossOnFill != null
                    ? transaction.TrailingStopLossOnFill.Distance.ToString()
                    : string.Empty, transaction.TrailingStopLossOnFill != null ? transaction.TrailingStopLossOnFill.Distance : 0, null);
                row.AddCell(transaction.GTDTime, new DateTimeFormattingDescription(transaction.GTDTime));

                report.Rows.Add(row);
            }

            return report;
        }

        /// <summary>
        /// Two account configuration changes; each handler returns without a request when the
        /// account or the new value is missing.
        /// </summary>
        public override IList<MessageAccountOperation> GetAccountOperations(CancellationToken token)
        {
            return
            [
                new()
                {
                    // The margin rate field is limited in the form to 0.1 to 1.0 in steps of 0.1.
                    Name = "Set margin rate",
                    ButtonText = "Confirm",
                    Settings = new List<SettingItem>
                    {
                        new SettingItemAccount("Account", null),
                        new SettingItemDouble("Margin rate", 0)
                        {
                            Increment = 0.1,
                            DecimalPlaces = 1,
                            Minimum = 0.1,
                            Maximum = 1.0
                        }
                    },
                    ExecuteHandler = (settings) =>
                    {
                        var accountId = settings.GetItemByPath("Account")?.GetValue<Account>()?.Id;
                        if (string.IsNullOrEmpty(accountId))
                            return;
                        var marginRate = settings.GetItemByPath("Margin rate")?.GetValue<double>();
                        if (marginRate == null)
                            return;
                        // Sent without cancellation; only marginRate is set in the request body.
                        Rest.PatchAccountConfiguration(this.httpClient, accountId, new AccountConfigurationRequest() { marginRate = marginRate }, CancellationToken.None);
                    }
                },
                new()
                {
                    Name = "Change account name",
                    ButtonText = "Confirm",
                    Settings = new List<SettingItem>
                    {
                        new SettingItemAccount("Account", null),
                        new SettingItemString("New account name", string.Empty)
                    },
                    ExecuteHandler = (settings) =>
                    {
                        var accountId = settings.GetItemByPath("Account")?.GetValue<Account>()?.Id;
                        if (string.IsNullOrEmpty(accountId))
                            return;
                        var newAccountName = settings.GetItemByPath("New account name")?.GetValue<string>();
                        if (string.IsNullOrEmpty(newAccountName))
                            return;
                        // Only the alias is set in the request body, with no cancellation.
                        Rest.PatchAccountConfiguration(this.httpClient, accountId, new AccountConfigurationRequest() { alias = newAccountName }, CancellationToken.None);
                    }
                }
            ];
        }
    }
}
