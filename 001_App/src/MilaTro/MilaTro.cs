/*
 * Adapts a T4.API Host session to the TradingPlatform Vendor contract: Connect validates the login
 * settings, builds the host and blocks until its login response arrives, after which the platform
 * calls the overrides for symbols, quotes, history, accounts and orders. Requests that the API
 * answers through callbacks are bridged with ResponseWaiter objects, each given an ID from
 * requestCounter, and the calling method waits on them with a timeout before building its result.
 * Market and account events are turned into platform messages with PushMessage, and server
 * timestamps are converted to UTC through serverTimeZone. Several methods fill caches that others
 * read: GetExchanges fills exchanges for SearchSymbols, GetOptionSeries fills optionSeries for
 * GetStrikes, position updates fill positionPnLs for CalculatePnL, and GetPendingOrders seeds
 * orderUpdateTimes for the order-update filter, so those calls must come first. Disconnect
 * detaches the account-level handlers and disposes the host.
 */
using AuthenticodeExaminer;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Configuration;
using System.Linq;
using System.Net.NetworkInformation;
using System.Text;
using System.Threading;
using App.Text;
using T4;
using T4.API;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;

namespace MilaTro
{
	/// <summary>
	/// Vendor. It is created by TradingPlatform when the vendor assembly is loaded.
	/// </summary>
	public sealed class MilaTro : Vendor
	{
		/// <summary>
		/// Gets the ID of vendor.
		/// </summary>
		private const string VENDOR_NAME = "WELVANIX";
        public const string KEY_INFO_GROUP = "#80.Info";
        private const string FIRM = "Firm";
        private const string GENERAL_GROUP = "#10.General";
        private const string TRADING_INFO_GROUP = "#20.Trading info";
        private const string RISK_MANAGEMENT_GROUP = "#50.Risk management";
        private const string MARGIN_GROUP = "#20.Margin";
        private const string WARNINGS_GROUP = "#60.Warnings";

        /// <summary>
        /// Exchange objects keyed by ExchangeID. GetExchanges fills and overwrites these entries;
        /// SearchSymbols reads them and skips any requested exchange ID that is missing, so a
        /// search made before GetExchanges returns nothing.
        /// </summary>
        private readonly ConcurrentDictionary<string, T4.API.Exchange> exchanges;
        /// <summary>
        /// Markets of each option series, keyed by the series ID that GetOptionSeries builds from
        /// contract ID plus exchange ID. GetStrikes answers only from this cache, so a series ID
        /// not stored here gives an empty strike list.
        /// </summary>
        private readonly ConcurrentDictionary<string, T4.API.Market[]> optionSeries;
        /// <summary>
        /// Market IDs with a quote subscription. Together with depthSubscriptions and
        /// lastSubscriptions it decides what the shared event handlers push: Info_MarketDepthUpdate
        /// sends a Quote only for IDs here, and UnSubscribeSymbol detaches a handler only once no
        /// set that needs it still holds the market.
        /// </summary>
        private readonly HashSet<string> quoteSubscriptions;
        /// <summary>
        /// Market IDs with a Level2 subscription; membership makes Info_MarketDepthUpdate send the
        /// full DOMQuote and makes Info_MarketCheckSubscription ask for all depth levels instead of
        /// the best level only.
        /// </summary>
        private readonly HashSet<string> depthSubscriptions;
        /// <summary>
        /// Market IDs with a Last subscription; Info_MarketTrade drops trades for any market not in
        /// this set.
        /// </summary>
        private readonly HashSet<string> lastSubscriptions;

        /// <summary>
        /// Session created by Connect and disposed and set to null by Disconnect. Many overrides
        /// use it without a null check, so they depend on Connect having run first.
        /// </summary>
        private T4.API.Host host = null;
        /// <summary>
        /// Login result handed from Host_LoginResponse to the polling loop in Connect. Connect sets
        /// it to null before creating a new host, so a result left from an earlier attempt cannot
        /// end the new wait.
        /// </summary>
        private LoginResponseEventArgs loginResponse;
        /// <summary>
        /// Source of request IDs for ResponseWaiter instances; Interlocked.Increment keeps the IDs
        /// distinct when methods run on different threads. Some of these IDs are also passed to
        /// GetMarkets calls together with the callback.
        /// </summary>
        private int requestCounter;
        /// <summary>
        /// Zone of the timestamps the server sends. Trade, depth, price-limit, order and history
        /// times are converted from it to UTC, and history request bounds go the other way, from
        /// UTC into this zone.
        /// </summary>
        private readonly TimeZoneInfo serverTimeZone;
        /// <summary>
        /// PnL per position ID (market ID, separator, account ID, as built by GetPositionId).
        /// Account_PositionUpdate replaces an entry on each update with a non-zero net and removes
        /// it when the net drops to zero; CalculatePnL returns the stored entry.
        /// </summary>
        private ConcurrentDictionary<string, PnL> positionPnLs;

        /// <summary>
        /// Created in Connect once a login response has arrived, used by Ping for the ICMP round
        /// trip and disposed in Disconnect.
        /// </summary>
        private System.Net.NetworkInformation.Ping pinger;

        /// <summary>
        /// Latest order Time seen for each order UniqueID. GetPendingOrders seeds it for working
        /// orders and Account_OrderUpdate advances it, skipping any update whose time is not later
        /// than the stored one.
        /// </summary>
        private readonly ConcurrentDictionary<string, DateTime> orderUpdateTimes;

        /// <summary>
        /// Constructor
        /// </summary>
        public MilaTro()
		{
            exchanges = new ConcurrentDictionary<string, T4.API.Exchange>();
            optionSeries = new ConcurrentDictionary<string, T4.API.Market[]>();

            quoteSubscriptions = new HashSet<string>();
            lastSubscriptions = new HashSet<string>();
            depthSubscriptions = new HashSet<string>();

            // FindSystemTimeZoneById throws TimeZoneNotFoundException when the ID is unknown on
            // the machine, so in that case construction fails and no instance exists.
            serverTimeZone = TimeZoneInfo.FindSystemTimeZoneById(StringTable.TimeZoneId());

            positionPnLs = new ConcurrentDictionary<string, PnL>();

            orderUpdateTimes = new ConcurrentDictionary<string, DateTime>();
        }

		/// <summary>
		/// Gets the vendor meta data.
		/// </summary>
		/// <returns>Vendor meta data.</returns>
		public static VendorMetaData GetVendorMetaData()
		{
			// The platform evaluates both lambdas when it needs them: one default connection built
			// from this assembly, and a parameter list holding a single login group.
			return new VendorMetaData
			{
				VendorName = StringTable.VendorName(),
				GetDefaultConnections = () => new List<ConnectionInfo>
				{
					CreateDefaultConnectionInfo(
						typeof(MilaTro).Assembly,
						StringTable.VendorName(),
						StringTable.VendorName(),
						StringTable.VendorDescription(),
						null),
				},

				GetConnectionParameters = () =>
				{
					var all = new List<SettingItem>();

					// Connect reads these four items back by the path (login group, item name).
					// The radio item stores the server as the int value of APIServerType, which
					// Connect unboxes and casts back, so the values here and that cast must stay
					// in step; Demo is the preselected choice.
					var ssLogin = new List<SettingItem>()
					{
						new SettingItemRadioLocalized(
							CONNECTION,
							new SelectItem(CONNECTION_DEMO, (int)APIServerType.APIServerTypeDemo),
							new List<SelectItem>
							{
								new SelectItem(CONNECTION_DEMO, (int)APIServerType.APIServerTypeDemo),
								new SelectItem(CONNECTION_REAL, (int)APIServerType.APIServerTypeReal)
							}),

						new SettingItemString(StringTable.FirmParameter(), string.Empty) { Text = loc.key(StringTable.FirmParameter()) },
						new SettingItemString(LOGIN_PARAMETER_USER, string.Empty),
						new SettingItemPassword(LOGIN_PARAMETER_PASSWORD, new PasswordHolder(StringTable.EmptyText(), true, StringTable.EmptyText())),
					};

					// Connect looks every item up under StringTable.LoginGroup(), so renaming the
					// group here without changing those lookups makes each credential read as
					// missing.
					all.Add(new SettingItemGroup(StringTable.LoginGroup(), ssLogin));
					return all;
				}
			};
		}

		/// <summary>
		/// Static constructor. Static constructor is required if your vendor depends on some third-party assemblies that are not in the working directory.
		/// </summary>
		static MilaTro()
		{
			// A static constructor runs once, before the first instance is created or any static
			// member is used, so these calls happen before GetVendorMetaData or Connect run.
			// AssemblyHelper is given the platform core assembly and this vendor's assembly, first
			// by file location and then as Assembly objects.
			AssemblyHelper.LoadAssemblyFile(typeof(TradingPlatform.BusinessLayer.Core).Assembly.Location);
			AssemblyHelper.LoadAssemblyFile(typeof(MilaTro).Assembly.Location);
			AssemblyHelper.LoadAssembly(typeof(TradingPlatform.BusinessLayer.Core).Assembly, typeof(MilaTro).Assembly);
		}

		/// <summary>
		/// Connect to service.
		/// </summary>
		/// <param name="connectRequestParameters">Login connect parameters.</param>
		/// <returns>Returns True if it connects successfully, it returns False otherwise.</returns>
		public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
		{
            // Writes the text False (the result of false.ToString()) into AppSettings under
            // StringTable.AppSettingKey(); it runs at the start of every attempt, before any
            // setting is checked, so it happens even when validation later fails.
            var appSettings = ConfigurationManager.AppSettings;
            appSettings.Set(StringTable.AppSettingKey(), false.ToString());

            // Settings are checked in the order firm, user, password, server; the first missing or
            // empty one ends Connect with a failure result and the later ones are never read.
            string firm = string.Empty;
            string login = string.Empty;
            string password = string.Empty;

            APIServerType server = default;

            #region firm
            // A missing item and an empty value are treated alike: firm stays empty and the check
            // below fails.
            var ss_login = connectRequestParameters.ConnectionSettings.GetItemByPath(StringTable.LoginGroup(), StringTable.FirmParameter());
            if (ss_login != null)
                firm = ss_login.Value.ToString();

            if (string.IsNullOrEmpty(firm))
                return ConnectionResult.CreateFail(loc._(StringTable.FirmRequiredMessage(), null, StringTable.ConnectionErrorContext()));
            #endregion firm

            #region user
            // The same path lookup is reused for the user name; ss_login is overwritten, so each
            // block tests only its own item.
            ss_login = connectRequestParameters.ConnectionSettings.GetItemByPath(StringTable.LoginGroup(), LOGIN_PARAMETER_USER);
            if (ss_login != null)
                login = ss_login.Value.ToString();

            if (string.IsNullOrEmpty(login))
                return ConnectionResult.CreateFail(loc._(StringTable.UserRequiredMessage(), null, StringTable.ConnectionErrorContext()));
            #endregion user

            #region password
            // The password item's Value must be a PasswordHolder; any other type, like a missing
            // item, leaves password empty and the check below fails.
            ss_login = connectRequestParameters.ConnectionSettings.GetItemByPath(StringTable.LoginGroup(), LOGIN_PARAMETER_PASSWORD);
            if (ss_login != null)
            {
                var c = ss_login.Value as PasswordHolder;
                if (c != null)
                    password = c.Password;
            }

            if (string.IsNullOrEmpty(password))
                return ConnectionResult.CreateFail(loc._(StringTable.PasswordRequiredMessage(), null, StringTable.ConnectionErrorContext()));
            #endregion password

            #region server
            // The selected item's Value is unboxed with (int) before the cast to APIServerType, so
            // it must hold a boxed int. When no item or no SelectItem is found, server keeps its
            // default value and the next check decides.
            var t = connectRequestParameters.ConnectionSettings.GetItemByPath(StringTable.LoginGroup(), CONNECTION);
            if (t != null)
            {
                var item = t.Value as SelectItem;
                if (item != null)
                    server = (APIServerType)(int)item.Value;
            }

            // Any value other than Demo or Real fails here, before a host is created.
            if (server != APIServerType.APIServerTypeDemo && server != APIServerType.APIServerTypeReal)
                return ConnectionResult.CreateFail(loc._(StringTable.InvalidServerMessage(), null, StringTable.ConnectionErrorContext()));
            #endregion server

            // The check above admits only Real and Demo, so one of the two cases always runs and
            // adress is not left empty on this path.
            string adress = string.Empty;
            switch (server)
            {
                case APIServerType.APIServerTypeReal:
                    adress = StringTable.RealServerAddress();
                    break;
                case APIServerType.APIServerTypeDemo:
                    adress = StringTable.DemoServerAddress();
                    break;
            }

            // Reset before the new host and its handler exist, so the wait below ends only on a
            // response delivered to this attempt or on cancellation.
            loginResponse = null;
            host = new T4.API.Host(server, StringTable.ApplicationName(), adress, firm, login, password);
            host.LoginResponse += Host_LoginResponse;

            // ожидаем ответ от сервера после логина
            while (loginResponse == null)
            {
                // The loop polls without sleeping until Host_LoginResponse, raised by the API,
                // stores a value; a cancellation request is the only other way out and returns a
                // failure.
                if (connectRequestParameters.CancellationToken.IsCancellationRequested)
                {
                    return ConnectionResult.CreateFail(StringTable.ConnectionCanceledMessage());
                }
            }

            // Created for both login outcomes; Disconnect disposes it either way.
            pinger = new System.Net.NetworkInformation.Ping();

            ConnectionResult res;
            // Get response LoginResponseEventArgs
            if (loginResponse.Result == LoginResult.Success)
            {
                res = ConnectionResult.CreateSuccess(StringTable.EmptyText());
            }
            else
            {
                // A server message takes precedence; without one, ConvertLoginResult names the
                // result. For example, BadPassword with an empty Text gives
                // StringTable.LoginBadPassword(), and a result it does not map gives the enum
                // name.
                res = ConnectionResult.CreateFail(string.IsNullOrEmpty(loginResponse.Text) ? ConvertLoginResult(loginResponse.Result) : loginResponse.Text);
            }

            return res;
		}

        /// <summary>
        /// Handler for the host's LoginResponse event; storing the args is what releases the
        /// polling loop in Connect.
        /// </summary>
        void Host_LoginResponse(T4.API.LoginResponseEventArgs k)
        {
            loginResponse = k;
        }

        /// <summary>
        /// Disconnect to service.
        /// </summary>
        public override void Disconnect()
		{
			// Detaches the login handler, the AccountDetails handler from OnConnected and the four
			// per-account handlers from GetAccounts, and unsubscribes each account before
			// disposing the host, so none of those handlers fire against a cleared host. Skipped
			// when Connect never created a host.
			if (host != null)
				{
                host.LoginResponse -= Host_LoginResponse;

                host.Accounts.AccountDetails -= Accounts_AccountDetails;

                foreach (T4.API.Account account in host.Accounts)
                    {
                    account.AccountUpdate -= Account_AccountUpdate;
                    account.PositionUpdate -= Account_PositionUpdate;
                    account.OrderUpdate -= Account_OrderUpdate;
                    account.OrderTrade -= Account_OrderTrade;
                    account.Unsubscribe();
                    }

                host.Dispose();
                host = null;
				}

			// The null-conditional covers a Disconnect before Connect reached the point where
			// pinger is created.
			pinger?.Dispose();

            base.Disconnect();
        }

		/// <summary>
		/// Called after successfull connection.
		/// </summary>
		/// <param name="token">Cancellation token.</param>
		public override void OnConnected(CancellationToken token)
		{
			base.OnConnected(token);

            // The AccountDetails handler is attached only after the base class has finished its
            // connected steps; Disconnect removes it.
            host.Accounts.AccountDetails += Accounts_AccountDetails;
        }

		/// <summary>
		/// Ping service.
		/// </summary>
		/// <returns>Ping result.</returns>
		public override PingResult Ping()
		{
            // Connection state comes from the host alone. The ICMP echo below only supplies
            // PingTime; when it fails, times out or throws, the result still reports Connected
            // with no time.
            if (!host.IsConnected)
                return new PingResult { State = PingEnum.Disconnected };

			var res = new PingResult { State = PingEnum.Connected };

            try
                {
                        // The echo is sent with DontFragment set, carrying the ASCII bytes of
                        // StringTable.PingPayload() to StringTable.PingHost().
                        var options = new PingOptions { DontFragment = true };

                        // Check Network State Using Ping
                        var buffer = Encoding.ASCII.GetBytes(StringTable.PingPayload());

                var dest = StringTable.PingHost();

                // Timeout in milliseconds: Send waits at most one second, and a reply with any
                // status other than Success, a timeout among them, leaves PingTime unset.
                var timeout = 1000;

                        var reply = pinger.Send(dest, timeout, buffer, options);
                        if (reply.Status == System.Net.NetworkInformation.IPStatus.Success)
                            res.PingTime = TimeSpan.FromMilliseconds(reply.RoundtripTime);
                    }
            catch (Exception e)
                {
                // Send can throw, for example when the destination name cannot be resolved; the
                // exception is logged and the Connected result is still returned.
                Core.Instance.Loggers.Log(e);
                }

            return res;
		}

        #region symbol

        /// <summary>
        /// Returns true, matching the on-request symbol methods below: GetNonFixedSymbol,
        /// SearchSymbols, GetFutureContracts, GetOptionSeries and GetStrikes.
        /// </summary>
        public override bool AllowNonFixedList
            {
                get
                {
                return true;
                }
            }

        /// <summary>
        /// Besides building the exchange list, this loop stores each Exchange in the exchanges
        /// cache under its ID, replacing any earlier entry; SearchSymbols can only search exchanges
        /// stored here.
        /// </summary>
        public override IList<MessageExchange> GetExchanges(CancellationToken token)
            {
            var res = new List<MessageExchange>();

            // https://t4api.pm/user_manual/#_Toc108448562

            foreach (T4.API.Exchange e in host.MarketData.Exchanges)
                {
                exchanges[e.ExchangeID] = e;

                var ee = new MessageExchange { Id = e.ExchangeID, ExchangeName = e.Description };
                res.Add(ee);
                }

            return res;
            }

        public override MessageSymbolTypes GetSymbolTypes(CancellationToken token)
            {
            // Maps each exchange's ContractType through ToSymbolType and removes duplicates, so
            // two option exchanges give one Options entry and all unmapped types collapse into one
            // Unknown.
            return new MessageSymbolTypes { SymbolTypes = host.MarketData.Exchanges.Select(c => ToSymbolType(c.ContractType)).Distinct().ToList() };
            }

        public override MessageSymbol GetNonFixedSymbol(GetSymbolRequestParameters requestParameters)
            {
            // GetMarket answers through Callback, which closes over this waiter: a Complete status
            // stores the first market, if any, and every status marks the waiter finished so the
            // wait below returns.
            var waiter = new ResponseWaiter<T4.API.Market>(Interlocked.Increment(ref requestCounter));

            void Callback(MarketListEventArgs args)
                {
                if (args.Status == MarketListEventArgs.StatusType.Complete)
                    waiter.Response = args.Markets.FirstOrDefault();

                waiter.isFinish = true;
                }

            host.MarketData.GetMarket(requestParameters.SymbolId, Callback);
            // Waits at most one minute; when WaitForResponse returns false the method returns
            // null, and it also returns null when the callback finished without a market.
            if (!waiter.WaitForResponse(TimeSpan.FromMinutes(1), requestParameters.CancellationToken))
                return null;

            var info = waiter.Response;

            if (info == null)
                return null;

            // Positions for these symbols are reported as gross, and the quoting currency is the
            // market currency, which is also pushed as an asset below.
            var res = new MessageSymbol(info.MarketID)
                {
                    QuotingCurrencyAssetID = info.Currency,
                    NettingType = NettingType.Gross
                };

            FillSymbolInfo(res, info);

            #region variable tick
            // Without a VTT string the symbol gets one tick over the whole price range: its size
            // is MinPriceIncrement converted with PriceToReal and its cost is MinPriceIncrement
            // times PointValue.
            if (string.IsNullOrEmpty(info.VTT))
                {
                res.VariableTickList = new List<VariableTick>
                        {
                                new VariableTick(
                                    (double)info.PriceToReal(info.MinPriceIncrement),
                                    (double)(info.MinPriceIncrement * info.PointValue),
                                    null)
                        };
                }
            else
                {
                // The VTT string is split on ';'. The first field is the base tick in raw price
                // units; each later field has the form bound=step, where the bound starts with
                // StringTable.LowerBoundMarker() or StringTable.UpperBoundMarker(). Fields without
                // exactly one '=' and fields that start with neither marker are skipped.
                res.VariableTickList = new List<VariableTick>();

                // The variable tick chart is stored in the VTT property of the Market object. 
                string[] numbers = info.VTT.Split(';');

                // int.Parse throws on a non-numeric first field, which ends GetNonFixedSymbol with
                // that exception.
                var basePrice = int.Parse(numbers[0]);

                for (var f = 1; f < numbers.Length; f = f + 1)
                    {
                    var r = numbers[f];

                    var t = r.Split('=');

                    if (t.Length == 2)
                        {
                        var left = t[0];
                        var priceStep = int.Parse(t[1]);
                        // A lower-bound field opens a band from the parsed bound up to +∞ whose
                        // tick size is PriceToReal(step) and whose tick cost is step times
                        // PointValue; the bound itself is used as parsed, without PriceToReal.
                        if (left.StartsWith(StringTable.LowerBoundMarker()))
                            {
                            var leftB = double.Parse(left.Replace(StringTable.LowerBoundMarker(), string.Empty));
                            res.VariableTickList.Add(new VariableTick(leftB,
                                double.PositiveInfinity,
                                true,
                                (double)info.PriceToReal(priceStep),
                                (double)(priceStep * info.PointValue),
                                null));
                            }
                        else if (left.StartsWith(StringTable.UpperBoundMarker()))
                            {
                            // An upper-bound field opens a band from −∞ up to the parsed bound,
                            // with the same size and cost rules as the lower-bound band.
                            var rightB = double.Parse(left.Replace(StringTable.UpperBoundMarker(), string.Empty));
                            res.VariableTickList.Add(new VariableTick(double.NegativeInfinity,
                                rightB,
                                true,
                                (double)info.PriceToReal(priceStep),
                                (double)(priceStep * info.PointValue),
                                null));
                            }
                        }
                    }

                // The base tick fills the gap between the bands, from the lowest RightBorder to
                // the highest LeftBorder. Example: base 2, a lower field with bound 1000 and step
                // 5, an upper field with bound 500 and step 1 give bands [1000, +∞) step 5 and
                // (−∞, 500) step 1; then Min(RightBorder) is 500 and Max(LeftBorder) is 1000, so
                // the middle band runs from 500 to 1000 with step 2.
                res.VariableTickList.Add(new VariableTick(res.VariableTickList.Min(c => c.RightBorder),
                                                         res.VariableTickList.Max(c => c.LeftBorder),
                                                         true,
                                                         (double)info.PriceToReal(basePrice),
                                                         (double)(basePrice * info.PointValue),
                                                         null));
                }
            #endregion variable tick

            // Each call pushes the market currency as an asset with a minimum change of 0.01, so
            // the QuotingCurrencyAssetID set above has a matching asset; fetching another symbol
            // pushes it again.
            PushMessage(new MessageAsset
            {
                Id = info.Currency,
                Name = info.Currency,
                Description = info.Currency,
                MinimumChange = 0.01
            });

            // SortIndex counter: every info item takes the next value, so items appear in the
            // order added. Strategy type gets 100 and ratio 101; with two legs that have a price
            // but no delta, leg 1 volume and price get 102 and 103, leg 2 volume and price 104 and
            // 105.
            var count = 100;

            #region base
            res.SymbolAdditionalInfo = new List<AdditionalInfoItem>
                {
                        new AdditionalInfoItem
                        {
                            GroupInfo = StringTable.SymbolInfoGroup(),
                            Id = StringTable.StrategyTypeId(),
                            NameKey = loc.key(StringTable.StrategyTypeKey()),
                            DataType = ComparingType.String,
                            Value = info.StrategyType,
                            SortIndex = count++,
                        },

                        new AdditionalInfoItem
                        {
                            GroupInfo = StringTable.SymbolInfoGroup(),
                            Id = StringTable.StrategyRatioId(),
                            NameKey = loc.key(StringTable.StrategyRatioKey()),
                            DataType = ComparingType.Decimal,
                            Value = info.StrategyRatio,
                            SortIndex = count++,
                        },
                };
            #endregion base

            // Legs are numbered from 1 in the IDs (StringTable.LegPrefix() plus position plus a
            // suffix), and each ID doubles as the NameKey. Volume is always added; price and delta
            // only when the leg has them, so each leg adds one to three items.
            for (int m = 0; m < info.Legs.Count; m++)
                {
                var t = info.Legs[m];
                var n = $"{StringTable.LegPrefix()}{m + 1}";

                var v = n + StringTable.LegVolumeSuffix();

                res.SymbolAdditionalInfo.Add(new AdditionalInfoItem
                    {
                    GroupInfo = StringTable.SymbolInfoGroup(),
                    Id = v,
                    NameKey = v,
                    DataType = ComparingType.Decimal,
                    Value = t.Volume,
                    SortIndex = count++,
                });

                // The leg price is converted with PriceToReal of the strategy market itself, info,
                // not of a separate leg market.
                if (t.Price.HasValue)
                    { 
                    var k = n + StringTable.LegPriceSuffix();

                        res.SymbolAdditionalInfo.Add(new AdditionalInfoItem
                        {
                            GroupInfo = StringTable.SymbolInfoGroup(),
                            Id = k,
                            NameKey = k,
                            DataType = ComparingType.Decimal,
                            Value = (double)info.PriceToReal(t.Price.Value),
                            SortIndex = count++,
                        });
                    }

                    if (t.Delta.HasValue)
                    { 
                    var l = n + StringTable.LegDeltaSuffix();

                    res.SymbolAdditionalInfo.Add(new AdditionalInfoItem
                        {
                        GroupInfo = StringTable.SymbolInfoGroup(),
                        Id = l,
                        NameKey = l,
                        DataType = ComparingType.Decimal,
                        Value = (double)t.Delta.Value,
                        SortIndex = count++,
                    });
                    }
                }

            return res;
            }

        /// <summary>
        /// Every matching contract gets its own market request, all issued before any wait, so the
        /// requests run side by side; results are then collected in request order.
        /// </summary>
        public override IList<MessageSymbolInfo> SearchSymbols(SearchSymbolsRequestParameters requestParameters)
            {
            // Requested symbol types are turned into T4 contract types; Unknown maps to none, so
            // asking only for Unknown finds nothing.
            var contract_types = requestParameters.SymbolTypes.SelectMany(c => ToContractTypes(c)).ToArray();

            var waiters = new List<ResponseWaiter<List<MessageSymbolInfo>>>();

            // exchanges
            foreach (var exchange_id in requestParameters.ExchangeIds)
                {
                // Only exchanges cached by GetExchanges can be searched; an unknown ID is skipped.
                if (!exchanges.TryGetValue(exchange_id, out var exchange))
                    continue;

                // An exchange is skipped when its own contract type is not requested, before any
                // of its contracts are examined.
                if (!contract_types.Contains(exchange.ContractType))
                    continue;

                // if contracts
                foreach (var contract in exchange.Contracts)
                    {
                    if (!contract_types.Contains(contract.ContractType))
                        continue;

                    // The search text must contain the contract ID, ignoring case, not the
                    // reverse: with contract ID ABC the text abcz5 matches while ab does not.
                    // LoadContracts then keeps only markets whose MarketRef or Description
                    // contains the whole search text.
                    if (!requestParameters.FilterName.Contains(contract.ContractID, StringComparison.InvariantCultureIgnoreCase))
                        continue;

                    ResponseWaiter<List<MessageSymbolInfo>> waiter;

                    waiter = LoadContracts(exchange.ExchangeID, contract.ContractID, requestParameters.FilterName);

                    waiters.Add(waiter);
                    }
                }

            var res = new List<MessageSymbolInfo>();

            foreach (var waiter in waiters)
                {
                // Each wait lasts up to 15 seconds; a waiter that times out or holds no list adds
                // nothing to the result.
                if (!waiter.WaitForResponse(TimeSpan.FromSeconds(15), CancellationToken.None))
                    continue;

                if (waiter.Response == null)
                    continue;

                res.AddRange(waiter.Response);
                }

            return res;
            }

        /// <summary>
        /// Loads all markets of one contract root on one exchange through LoadContracts with no
        /// text filter.
        /// </summary>
        public override IList<MessageSymbolInfo> GetFutureContracts(GetFutureContractsRequestParameters requestParameters)
            {
            var res = new List<MessageSymbolInfo>();

            var waiter = LoadContracts(requestParameters.ExchangeId, requestParameters.Root);

            // не дожинаем нормального ответа
            if (!waiter.WaitForResponse(TimeSpan.FromSeconds(15), CancellationToken.None))
                return res;

            // A time-out, or a callback that only reported Final, leaves the empty list as the
            // answer.
            if (waiter.Response == null)
                return res;

            return waiter.Response;
            }

        /// <summary>
        /// Builds one series per option contract related to the underlier. Each series is stored in
        /// optionSeries for GetStrikes, so GetStrikes only knows series returned by this method.
        /// </summary>
        public override IList<MessageOptionSerie> GetOptionSeries(GetOptionSeriesRequestParameters requestParameters)
            {
            var res = new List<MessageOptionSerie>();

            // The single-argument GetMarket returns the market directly; an unknown underlier
            // gives an empty list.
            var underlyingMarket = host.MarketData.GetMarket(requestParameters.UnderlierId);

            if (underlyingMarket == null)
                return res;

            var supportedTypes = ToContractTypes(SymbolType.Options);

            // Option contracts are taken from option-type exchanges and kept when their Relations
            // list the underlier's contract ID; an option contract on an exchange of another type
            // is not considered.
            var contracts = host.MarketData.Exchanges
                .Where(e => supportedTypes.Contains(e.ContractType))
                .SelectMany(e => e.Contracts)
                .Where(c => supportedTypes.Contains(c.ContractType))
                .Where(c => c.Relations.Any(r => r.ContractID == underlyingMarket.Contract.ContractID))
                .ToArray();

            var waiters = new List<ResponseWaiter<T4.API.Market[]>>();

            foreach (var c in contracts)
                {
                var waiter = new ResponseWaiter<T4.API.Market[]>(Interlocked.Increment(ref requestCounter));

                // A Final status only ends the wait, leaving Response null so the series is
                // skipped below; any other status stores the markets whose StrategyType is none
                // and ends it.
                void Callback(MarketListEventArgs args)
                    {
                    if (args.Status == MarketListEventArgs.StatusType.Final)
                        {
                        waiter.isFinish = true;
                        return;
                        }

                    waiter.Response = args.Markets.Where(m => m.StrategyType == StrategyType.StrategyTypeNone).ToArray();
                    waiter.isFinish = true;
                    }

                // The contract's GetMarkets receives the waiter's RequestId along with the
                // callback; all requests are issued before any wait starts.
                c.GetMarkets(Callback, waiter.RequestId);

                waiters.Add(waiter);
                }

            foreach (var waiter in waiters)
                {
                if (!waiter.WaitForResponse(TimeSpan.FromSeconds(15), CancellationToken.None))
                    continue;

                if (waiter.Response == null)
                    continue;

                // The first market stands for the whole series: its contract, exchange and
                // LastTradingDate give the series ID, exchange and expiration. An empty array
                // skips the series.
                var info = waiter.Response.FirstOrDefault();
                if (info == null)
                    continue;

                // The series ID is the contract ID followed directly by the exchange ID; for
                // contract ABC on exchange XY it is ABCXY. GetStrikes looks the markets up with
                // this same ID.
                var s = info.Contract.ContractID + info.Contract.Exchange.ExchangeID;

                var a = new MessageOptionSerie
                    {
                    Id = s,
                    UnderlierId = requestParameters.UnderlierId,
                    ExchangeId = info.Exchange.ExchangeID,
                    ExpirationDate = info.LastTradingDate,
                    };

                res.Add(a);

                // All markets of the series are kept, replacing any earlier array stored under the
                // same ID.
                optionSeries[s] = waiter.Response;
                }

            return res;
            }

        /// <summary>
        /// Turns every cached market of the series into symbol info; no server request is made
        /// here.
        /// </summary>
        public override IList<MessageSymbolInfo> GetStrikes(GetStrikesRequestParameters requestParameters)
            {
            var res = new List<MessageSymbolInfo>();

            if (!optionSeries.TryGetValue(requestParameters.SerieId, out var infos))
                return res;

            foreach (var info in infos)
                {
                var t = new MessageSymbolInfo(info.MarketID);
                FillSymbolInfo(t, info);

                res.Add(t);
                }

            return res;
            }

        #region private

        /// <summary>
        /// Starts a market request and returns its waiter at once; the caller does the waiting,
        /// which lets SearchSymbols issue many requests before waiting on any.
        /// </summary>
        private ResponseWaiter<List<MessageSymbolInfo>> LoadContracts(string exchangeId, string root, string filter = null)
            {
            var resp = new ResponseWaiter<List<MessageSymbolInfo>>(Interlocked.Increment(ref requestCounter));

            void Callback(MarketListEventArgs args)
            {
                // Final carries no markets here: it finishes the waiter, and when it is the first
                // call Response stays null, which callers treat as no result.
                if (args.Status == MarketListEventArgs.StatusType.Final)
                {
                    resp.isFinish = true;
                    return;
                }

                // Each non-Final callback replaces Response with a fresh list rather than
                // appending to it.
                resp.Response = new List<MessageSymbolInfo>();
                foreach (T4.API.Market info in args.Markets)
                {
                    // A null or empty filter keeps every market; otherwise a market stays when its
                    // MarketRef or Description contains the filter, ignoring case.
                    if (!string.IsNullOrEmpty(filter)
                        && !info.MarketRef.Contains(filter, StringComparison.InvariantCultureIgnoreCase)
                        && !info.Description.Contains(filter, StringComparison.InvariantCultureIgnoreCase))
                        continue;

                    var t = new MessageSymbolInfo(info.MarketID);
                    FillSymbolInfo(t, info);

                    resp.Response.Add(t);
                }

                resp.isFinish = true;
            }

            host.MarketData.GetMarkets(exchangeId, root, Callback, resp.RequestId);
            return resp;
        }

        /// <summary>
        /// Shared by the single-symbol, search, futures and strike results: copies name,
        /// description and exchange, maps the contract type and marks history as Last, then adds
        /// fields by symbol type.
        /// </summary>
        static void FillSymbolInfo(MessageSymbolInfo k, T4.API.Market l)
            {
            k.Name = l.MarketRef;
            k.Description = l.Description;
            k.ExchangeId = l.ExchangeID;
            k.SymbolType = ToSymbolType(l.ContractType);
            k.HistoryType = TradingPlatform.BusinessLayer.HistoryType.Last;
            if (k is MessageSymbol ks) // lot sizes are members of MessageSymbol only
            {
            ks.MinLot = 1;
            ks.LotStep = (double)l.VolumeIncrement;
            }

            switch (k.SymbolType)
                {
                // Futures: the root is the contract ID, expiration and last trading date both come
                // from LastTradingDate, and any strategy type other than none makes the contract a
                // spread.
                case SymbolType.Futures:
                    k.Root = l.Contract.ContractID;
                    k.ExpirationDate = l.LastTradingDate;
                    k.LastTradingDate = l.LastTradingDate;
                    k.FutureContractType = l.StrategyType != StrategyType.StrategyTypeNone ? FutureContractType.Spread : FutureContractType.Outright;
                    k.AvailableOptions = AvailableDerivatives.All;
                    break;
                // Options: a missing strike becomes NaN; only CONTRACT_TYPE_CALL_OPTION gives
                // Call, so put and stock-option contracts both come out as Put.
                case SymbolType.Options:
                    k.UnderlierId = l.Underlying?.MarketID;
                    k.ExpirationDate = l.LastTradingDate;
                    k.LastTradingDate = l.LastTradingDate;
                    k.StrikePrice = l.StrikePrice.HasValue ? (double)l.PriceToReal(l.StrikePrice.Value) : double.NaN;
                    k.OptionType = l.ContractType == ContractType.CONTRACT_TYPE_CALL_OPTION ? TradingPlatform.BusinessLayer.OptionType.Call : TradingPlatform.BusinessLayer.OptionType.Put;
                    break;
                // Every other type, Unknown included, advertises both futures and options.
                default:
                    k.AvailableFutures = AvailableDerivatives.All;
                    k.AvailableOptions = AvailableDerivatives.All;
                    break;
                }
            }

        /// <summary>
        /// Maps T4 contract types to platform symbol types; all three option contract types become
        /// Options and any unmapped type becomes Unknown. ToContractTypes below is the reverse
        /// mapping and must be kept in step with this one.
        /// </summary>
        private static SymbolType ToSymbolType(ContractType t)
            {
            switch (t)
                {
                case ContractType.CONTRACT_TYPE_CALL_OPTION:
                case ContractType.CONTRACT_TYPE_PUT_OPTION:
                case ContractType.CONTRACT_TYPE_STOCK_OPTION:
                    return SymbolType.Options;
                case ContractType.CONTRACT_TYPE_ECONOMIC_ACTUAL:
                    return SymbolType.Economic;
                case ContractType.CONTRACT_TYPE_FUTURE:
                    return SymbolType.Futures;
                case ContractType.CONTRACT_TYPE_INDEX:
                    return SymbolType.Indexes;
                case ContractType.CONTRACT_TYPE_STOCK_CFD:
                    return SymbolType.CFD;
                case ContractType.CONTRACT_TYPE_CRYPTO_CURRENCY:
                    return SymbolType.Cryptocurrency;
                default:
                    return SymbolType.Unknown;
                }
            }

        /// <summary>
        /// Reverse of ToSymbolType: Options expands to three contract types, and Unknown or any
        /// other type gives an empty array, so filters built from it match nothing.
        /// </summary>
        private static ContractType[] ToContractTypes(SymbolType t)
            {
            switch (t)
                {
                case SymbolType.Options:
                    return new[] { ContractType.CONTRACT_TYPE_CALL_OPTION, ContractType.CONTRACT_TYPE_PUT_OPTION, ContractType.CONTRACT_TYPE_STOCK_OPTION };
                case SymbolType.Economic:
                    return new[] { ContractType.CONTRACT_TYPE_ECONOMIC_ACTUAL };
                case SymbolType.Futures:
                    return new[] { ContractType.CONTRACT_TYPE_FUTURE };
                case SymbolType.Indexes:
                    return new[] { ContractType.CONTRACT_TYPE_INDEX };
                case SymbolType.CFD:
                    return new[] { ContractType.CONTRACT_TYPE_STOCK_CFD };
                case SymbolType.Cryptocurrency:
                    return new[] { ContractType.CONTRACT_TYPE_CRYPTO_CURRENCY };
                default:
                    return Array.Empty<ContractType>();
                }
            }

        #endregion private

        #endregion symbol

        #region subscribe
        /// <summary>
        /// Subscribe price and depth quotes for instrument
        /// </summary>
        public override void SubscribeSymbol(SubscribeQuotesParameters parameters)
            {
            // Attaches handlers for the chosen feed and then subscribes depth for every subscribe
            // type, Last included. Each handler is removed before it is added, so a repeated
            // subscribe for the same market does not attach it twice.
            var info = host.MarketData.GetMarket(parameters.SymbolId);
            if (info == null)
                return;

            // Depth defaults to the best level; only Level2 asks for all levels.
            var dl = DepthLevels.BestOnly;
            switch (parameters.SubscribeType)
                {
                case SubscribeQuoteType.Quote:
                    quoteSubscriptions.Add(info.MarketID);
                    info.MarketDepthUpdate -= Info_MarketDepthUpdate;
                    info.MarketDepthUpdate += Info_MarketDepthUpdate;
                    break;
                case SubscribeQuoteType.Level2:
                    depthSubscriptions.Add(info.MarketID);
                    info.MarketDepthUpdate -= Info_MarketDepthUpdate;
                    info.MarketDepthUpdate += Info_MarketDepthUpdate;
                    dl = DepthLevels.All;
                    break;
                // Last pushes the current trade at once as a DayBar, with its time converted to
                // UTC, so the platform gets a last price before the next trade event; a missing
                // trade or price pushes nothing.
                case SubscribeQuoteType.Last:
                    lastSubscriptions.Add(info.MarketID);

                    var t = info.GetTrade();
                    if (t != null)
                        if (t.Price.HasValue)
                            PushMessage(new DayBar(info.MarketID, TimeZoneInfo.ConvertTimeToUtc(t.Time, serverTimeZone))
                                {
                                    Last = (double)info.PriceToReal(t.Price.Value),
                                    LastSize = t.Volume
                                });

                    info.MarketTrade -= Info_MarketTrade;
                    info.MarketTrade += Info_MarketTrade;
                    break;
                }

            // These four handlers serve every subscribe type; they are removed first so they are
            // attached only once per market.
            info.MarketHighLow -= Info_MarketHighLow;
            info.MarketSettlement -= Info_MarketSettlement;
            info.MarketPriceLimits -= Info_MarketPriceLimits;
            info.MarketCheckSubscription -= Info_MarketCheckSubscription;
            info.MarketHighLow += Info_MarketHighLow;
            info.MarketSettlement += Info_MarketSettlement;
            info.MarketPriceLimits += Info_MarketPriceLimits;
            info.MarketCheckSubscription += Info_MarketCheckSubscription;

            // Requests the aggregated book at the level chosen above; Info_MarketCheckSubscription
            // asks for all levels while the market is in depthSubscriptions.
            info.DepthSubscribe(DepthBuffer.Aggregated, dl);
            }

        /// <summary>
        /// Unsubscribe price and depth quotes for instrument
        /// </summary>
        public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
            {
            // Removes the market from the matching set, then detaches shared handlers only when no
            // remaining subscription needs them. Example: with Quote and Last active,
            // unsubscribing Quote detaches the depth handler but keeps the high/low, settlement,
            // price-limit and check handlers and the depth subscription, because Last is still
            // set.
            var info = host.MarketData.GetMarket(parameters.SymbolId);
            if (info == null)
                return;

            switch (parameters.SubscribeType)
                {
                case SubscribeQuoteType.Quote:
                    quoteSubscriptions.Remove(info.MarketID);
                    break;
                case SubscribeQuoteType.Level2:
                    depthSubscriptions.Remove(info.MarketID);
                    break;
                case SubscribeQuoteType.Last:
                    lastSubscriptions.Remove(info.MarketID);
                    info.MarketTrade -= Info_MarketTrade;
                    break;
                }

            // The depth handler serves both Quote and Level2, so it stays while either set holds
            // the market.
            if (!quoteSubscriptions.Contains(info.MarketID) && !depthSubscriptions.Contains(info.MarketID))
                info.MarketDepthUpdate -= Info_MarketDepthUpdate;

            // DepthUnsubscribe and the shared handlers go only when the market is in none of the
            // three sets.
            if (!quoteSubscriptions.Contains(info.MarketID) && !depthSubscriptions.Contains(info.MarketID) && !lastSubscriptions.Contains(info.MarketID))
                {
                info.MarketHighLow -= Info_MarketHighLow;
                info.MarketSettlement -= Info_MarketSettlement;
                info.MarketPriceLimits -= Info_MarketPriceLimits;
                info.MarketCheckSubscription -= Info_MarketCheckSubscription;
                info.DepthUnsubscribe();
                }
            }

        /// <summary>
        /// A trade at the offer maps to Buy and a trade at the bid to Sell; Undefined maps to
        /// NotSet and any other value to None.
        /// </summary>
        private static AggressorFlag ToAggressorFlag(BidOffer t)
            {
            switch (t)
                {
                case BidOffer.Offer:
                    return AggressorFlag.Buy;

                case BidOffer.Undefined:
                    return AggressorFlag.NotSet;

                case BidOffer.Bid:
                    return AggressorFlag.Sell;

                default:
                    return AggressorFlag.None;
                }
            }

        /// <summary>
        /// Attached per market by SubscribeSymbol. Trades for markets not in lastSubscriptions and
        /// trades without a price are dropped; the others become Last ticks with the raw price
        /// converted by PriceToReal and the time converted to UTC.
        /// </summary>
        private void Info_MarketTrade(T4.API.MarketTradeEventArgs k)
            {
            if (!lastSubscriptions.Contains(k.Market.MarketID))
                return;

            if (!k.Trade.Price.HasValue)
                return;

            PushMessage(new Last(k.Market.MarketID, (double)k.Market.PriceToReal(k.Trade.Price.Value), (double)k.Trade.Volume, TimeZoneInfo.ConvertTimeToUtc(k.Trade.Time, serverTimeZone))
                {
                    AggressorFlag = ToAggressorFlag(k.Trade.AtBidOrOffer)
                });
            }

        private void Info_MarketDepthUpdate(T4.API.MarketDepthUpdateEventArgs k)
            {
            var market = k.Market;
            var id = k.Market.MarketID;

            // One UTC timestamp for the whole update is shared by the Quote and the DOMQuote built
            // below.
            var dt = TimeZoneInfo.ConvertTimeToUtc(k.Depth.Time, serverTimeZone);

            // Quote from the top level of each side; an empty side leaves its price and size as
            // NaN, so a one-sided book still pushes a Quote.
            if (quoteSubscriptions.Contains(id))
                {
                double bid = double.NaN, offer = double.NaN, bidSize = double.NaN, offerSize = double.NaN;

                if (k.Depth.Bids.Count > 0)
                    {
                    bid = (double)market.PriceToReal(k.Depth.Bids[0].Price);
                    bidSize = k.Depth.Bids[0].Volume;
                    }

                if (k.Depth.Offers.Count > 0)
                    {
                    offer = (double)market.PriceToReal(k.Depth.Offers[0].Price);
                    offerSize = k.Depth.Offers[0].Volume;
                    }

                PushMessage(new Quote(id, bid, bidSize, offer, offerSize, dt));
                }

            // Full book: every bid and offer level becomes a Level2Quote. The level ID is a side
            // prefix plus the raw price, so a level keeps its ID while its price is unchanged; for
            // a raw offer price 12345 it is StringTable.AskDealIdPrefix() followed by 12345.
            if (depthSubscriptions.Contains(id))
                {
                var q = new DOMQuote(id, dt);

                for (int m = 0; m < k.Depth.Offers.Count; m++)
                    {
                    var o = k.Depth.Offers[m];

                    // ImpliedSize is looked up in the implied offer book by the same raw price;
                    // the ?. and ?? give 0 when that book has no entry there.
                    q.Asks.Add(new Level2Quote(
                        QuotePriceType.Ask,
                        id,
                        $"{StringTable.AskDealIdPrefix()}{o.Price}",
                        (double)market.PriceToReal(o.Price),
                        o.Volume,
                        dt)
                        { ImpliedSize = k.Depth.ImpliedOffers[o.Price]?.Volume ?? 0 });
                    }

                for (int m = 0; m < k.Depth.Bids.Count; m++)
                    {
                    var o = k.Depth.Bids[m];

                    q.Bids.Add(new Level2Quote(
                        QuotePriceType.Bid,
                        id,
                        $"{StringTable.BidDealIdPrefix()}{o.Price}",
                        (double)market.PriceToReal(o.Price),
                        o.Volume,
                        dt)
                        { ImpliedSize = k.Depth.ImpliedBids[o.Price]?.Volume ?? 0 });
                    }

                PushMessage(q);
                }
            }

        /// <summary>
        /// Nothing is pushed unless at least one of open, high or low is present; the bar is
        /// stamped with the current UTC time, not a server time, and only the present fields are
        /// set.
        /// </summary>
        private void Info_MarketHighLow(MarketHighLowEventArgs k)
            {
            if (!k.HighLow.OpenPrice.HasValue
                && !k.HighLow.HighPrice.HasValue
                && !k.HighLow.LowPrice.HasValue)
                return;

            var b = new DayBar(k.Market.MarketID, Core.Instance.TimeUtils.DateTimeUtcNow);

            if (k.HighLow.OpenPrice.HasValue)
                b.Open = (double)k.Market.PriceToReal(k.HighLow.OpenPrice.Value);

            if (k.HighLow.HighPrice.HasValue)
                b.High = (double)k.Market.PriceToReal(k.HighLow.HighPrice.Value);

            if (k.HighLow.LowPrice.HasValue)
                b.Low = (double)k.Market.PriceToReal(k.HighLow.LowPrice.Value);

            PushMessage(b);
            }

        /// <summary>
        /// Answers the event by requiring at least the aggregated book with all levels while the
        /// market is in depthSubscriptions, and the best level otherwise.
        /// </summary>
        private void Info_MarketCheckSubscription(MarketCheckSubscriptionEventArgs k)
            {
            k.DepthSubscribeAtLeast(DepthBuffer.Aggregated,
                depthSubscriptions.Contains(k.Market.MarketID)
                    ? DepthLevels.All
                    : DepthLevels.BestOnly);
            }

        /// <summary>
        /// Open interest is always set; the previous settlement price only when the settlement has
        /// one. As with high/low, the bar is stamped with the current UTC time.
        /// </summary>
        private void Info_MarketSettlement(MarketSettlementEventArgs k)
            {
            var b = new DayBar(k.Market.MarketID, Core.Instance.TimeUtils.DateTimeUtcNow)
                {
                    OpenInterest = (double)k.Settlement.OpenInterest,
                };

            if (k.Settlement.Price.HasValue)
                b.PrevSettlementPrice = (double)k.Market.PriceToReal(k.Settlement.Price.Value);

            PushMessage(b);
            }

        /// <summary>
        /// Skipped when neither limit is present; unlike the high/low and settlement bars, this bar
        /// carries the limits' own time converted from the server zone.
        /// </summary>
        private void Info_MarketPriceLimits(MarketPriceLimitsEventArgs k)
            {
            if (!k.PriceLimits.HighPrice.HasValue && !k.PriceLimits.LowPrice.HasValue)
                return;

            var b = new DayBar(k.Market.MarketID, TimeZoneInfo.ConvertTimeToUtc(k.PriceLimits.Time, serverTimeZone));

            if (k.PriceLimits.HighPrice.HasValue)
                b.TopPriceLimit = (double)k.Market.PriceToReal(k.PriceLimits.HighPrice.Value);

            if (k.PriceLimits.LowPrice.HasValue)
                b.BottomPriceLimit = (double)k.Market.PriceToReal(k.PriceLimits.LowPrice.Value);

            PushMessage(b);
            }

        #endregion subscribe

        #region history

        /// <summary>
        /// The allowed periods are the ones LoadHistory accepts: one second, minute, hour and day,
        /// each with multiplier 1. Minute-based downloads step one day at a time and tick downloads
        /// one hour, and only Last history is offered for either aggregation.
        /// </summary>
        public override HistoryMetadata GetHistoryMetadata(CancellationToken cancelationToken)
            {
            var metadata = new HistoryMetadata
                {
                    AllowedAggregations = new[] { StringTable.TickAggregation(), StringTable.TimeAggregation() },
                    AllowedPeriodsHistoryAggregationTime = new[] {
                Period.SECOND1,
				Period.MIN1,
				Period.HOUR1,
				Period.DAY1,
			},

                    AllowedHistoryTypesHistoryAggregationTime = new[]
                    {
					HistoryType.Last
                    },
                    AllowedHistoryTypesHistoryAggregationTick = new[]
                    {
					HistoryType.Last
                    },
                    DownloadingStep_Minute = TimeSpan.FromDays(1),
                    DownloadingStep_Tick = TimeSpan.FromHours(1),
                };

            return metadata;
            }

        /// <summary>
        /// Issues one chart-data request and blocks until the callback finishes it, the token is
        /// cancelled, or five minutes pass, then returns the items collected by then.
        /// </summary>
        public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters)
            {
            var items = new List<IHistoryItem>();

            // An unknown symbol, an unsupported aggregation or an unsupported period each give an
            // empty list rather than an error.
            var symbol = host.MarketData.GetMarket(requestParameters.SymbolId);
            if (symbol == null)
                return items;

            var data_type = ChartDataType.Trades;
            switch (requestParameters.Aggregation)
                {
                case HistoryAggregationTick _:
                    data_type = ChartDataType.Trades;
                    break;

                // Only multiplier 1 is accepted: a 1-minute request maps to TimeMinutes, while a
                // 5-minute request falls to the default case and returns an empty list.
                case HistoryAggregationTime ht when ht.Period.PeriodMultiplier == 1:
                    switch (ht.Period.BasePeriod)
                        {
                        case BasePeriod.Second:
                            data_type = ChartDataType.TimeSeconds;
                            break;

                        case BasePeriod.Minute:
                            data_type = ChartDataType.TimeMinutes;
                            break;

                        case BasePeriod.Hour:
                            data_type = ChartDataType.TimeHours;
                            break;

                        case BasePeriod.Day:
                            data_type = ChartDataType.TimeDays;
                            break;

                        default:
                            return items;
                        }
                    break;

                default:
                    return items;
                }

            // The request bounds arrive in UTC and are converted into the server zone before the
            // request; each row's time is converted back to UTC below.
            var startTime = TimeZoneInfo.ConvertTimeFromUtc(requestParameters.FromTime, serverTimeZone);
            var endTime = TimeZoneInfo.ConvertTimeFromUtc(requestParameters.ToTime, serverTimeZone);

            var waiter = new ResponseWaiterBase(Interlocked.Increment(ref requestCounter));

            void Callback(IChartDataRequest chartDataRequest)
                {
                // An error status is logged at System level and finishes the waiter, so
                // LoadHistory returns the empty list.
                if (chartDataRequest.Status == ChartDataRequestStatus.Error)
                    {
                    Core.Instance.Loggers.Log(chartDataRequest.StatusMessage, LoggingLevel.System);
                    waiter.isFinish = true;
                    return;
                    }

                var di = chartDataRequest.Data;

                // Rows are read one at a time; a cancellation request stops the loop without
                // finishing the waiter, and the wait below then ends through the same token.
                while (di.Read())
                    {
                    if (requestParameters.CancellationToken.IsCancellationRequested)
                        return;

                    switch (di.Change)
                        {
                        // Trade rows become HistoryItemLast at the trade time; TimeBarClose rows
                        // become HistoryItemBar keyed by the bar start time. Rows of any other
                        // change kind are ignored.
                        case ChartDataChange.Trades:
                            {
                            var dt = TimeZoneInfo.ConvertTimeToUtc(di.Time, serverTimeZone);
                            items.Add(
                                new HistoryItemLast
                                {
                                    TicksLeft = dt.Ticks,
                                    Price = (double)symbol.PriceToReal(di.TradePrice),
                                    Volume = (double)di.TradeVolume,
                                    AggressorFlag = ToAggressorFlag(di.AtBidOrOffer),
                                    OpenInterest = (double)di.OpenInterest
                                });
                            }
                            break;
                        case ChartDataChange.TimeBarClose:
                            {
                            var dt = TimeZoneInfo.ConvertTimeToUtc(di.BarStartTime, serverTimeZone);
                            items.Add(
                                new HistoryItemBar
                                {
                                    TicksLeft = dt.Ticks,
                                    Open = (double)symbol.PriceToReal(di.OpenPrice),
                                    High = (double)symbol.PriceToReal(di.HighPrice),
                                    Low = (double)symbol.PriceToReal(di.LowPrice),
                                    Close = (double)symbol.PriceToReal(di.ClosePrice),
                                    Volume = (double)di.BarVolume,
                                    Ticks = di.BarTradeCount,
                                    OpenInterest = (double)di.OpenInterest
                                });
                            }
                            break;
                        }
                    }

                waiter.isFinish = true;
                }

            symbol.BeginRequestChartData(startTime, endTime, data_type, Callback);
            // The wait's result is not checked: after a time-out or cancellation the items
            // gathered so far are returned.
            waiter.WaitForResponse(TimeSpan.FromMinutes(5), requestParameters.CancellationToken);

            return items;
            }

            #endregion history

            #region portfolio

            #region account
            /// <summary>
            /// The first rule depends on whether the master user has the role named by
            /// StringTable.TradingRole(); the others are constant values.
            /// </summary>
            public override IList<TradingPlatform.BusinessLayer.Integration.MessageRule> GetRules(CancellationToken token)
            {
                var rules = new List<TradingPlatform.BusinessLayer.Integration.MessageRule>
                {
                    new TradingPlatform.BusinessLayer.Integration.MessageRule
			            {
				            Name = StringTable.RuleName1(),
				            Value = host.MasterUser.IsInRole(StringTable.TradingRole()),
			            },
                    new TradingPlatform.BusinessLayer.Integration.MessageRule
			            {
				            Name = StringTable.RuleName2(),
				            Value = false,
			            },
                    new TradingPlatform.BusinessLayer.Integration.MessageRule
			            {
				            Name = StringTable.RuleName3(),
				            Value = false,
			            },
                    new TradingPlatform.BusinessLayer.Integration.MessageRule
			            {
				            Name = StringTable.RuleName4(),
				            Value = false,
			            },
                    new TradingPlatform.BusinessLayer.Integration.MessageRule
			            {
				            Name = StringTable.RuleName5(),
				            Value = false,
			            },
                    new TradingPlatform.BusinessLayer.Integration.MessageRule
			            {
				            Name = StringTable.RuleName6(),
				            Value = 32,
			            },
                    new TradingPlatform.BusinessLayer.Integration.MessageRule
			            {
				            Name = StringTable.RuleName7(),
				            Value = true,
			            },
                    new TradingPlatform.BusinessLayer.Integration.MessageRule
			            {
				            Name = StringTable.RuleName8(),
				            Value = true,
			            },
                };

                return rules;
            }

            /// <summary>
            /// One asset whose ID, StringTable.DefaultAssetId(), is also the AssetId that
            /// ToMessageAccount sets on every account.
            /// </summary>
            public override IList<MessageAsset> GetAssets(CancellationToken token)
            {
                var defaultAsed = StringTable.DefaultAssetId();

                return new List<MessageAsset>
                {
                    new MessageAsset
                    {
                        Id = defaultAsed,
                        Name = defaultAsed,
                        MinimumChange = 0.01
                    },
                };
            }

            /// <summary>
            /// For each account: attach the four update handlers, subscribe with a completion
            /// callback and wait up to a minute for it; the callback converts and adds the account.
            /// Accounts are handled one after another, and a cancellation request returns the
            /// accounts gathered so far.
            /// </summary>
            public override IList<MessageAccount> GetAccounts(CancellationToken token)
            {
                var accounts = new List<MessageAccount>();

                foreach (T4.API.Account info in host.Accounts)
                {
                    if (token.IsCancellationRequested)
                        return accounts;

                    // https://t4api.pm/user_manual/#event-driven

                    info.AccountUpdate += Account_AccountUpdate;
                    info.PositionUpdate += Account_PositionUpdate;
                    info.OrderUpdate += Account_OrderUpdate;
                    info.OrderTrade += Account_OrderTrade;

                    var waiter = new ResponseWaiterBase(Interlocked.Increment(ref requestCounter));

                    void Callback(AccountCompleteEventArgs args)
                    {
                        accounts.Add(ToMessageAccount(args.Account));
                        waiter.isFinish = true;
                    }

                    info.Subscribe(true, Callback);
                    // If the completion callback has not run within the minute, the account is
                    // missing from the returned list.
                    waiter.WaitForResponse(TimeSpan.FromMinutes(1), token);
                }

                return accounts;
            }

            /// <summary>
            /// Flattens the positions of all accounts, leaving out flat ones with Net zero; signs
            /// and sides come from ToOpenPosition.
            /// </summary>
            public override IList<MessageOpenPosition> GetPositions(CancellationToken token)
            {
                return host.Accounts.SelectMany(c => c.Positions.Where(c => c.Net != 0).Select(c => ToOpenPosition(c))).ToList();
            }

            /// <summary>
            /// Besides returning working orders, this pushes the trades of every order, completed
            /// ones included, as platform trades.
            /// </summary>
            public override IList<MessageOpenOrder> GetPendingOrders(CancellationToken token)
            {
                var orders = new List<MessageOpenOrder>();

                foreach (T4.API.Account account in host.Accounts)
                {
                    foreach (var order in account.Orders)
                    {
                        foreach (var trade in order.Trades)
                        {
                            PushMessage(ToMessageTrade(trade));
                        }

                        // Only orders whose status is not Complete are returned; their current
                        // Time is recorded so Account_OrderUpdate ignores older updates that
                        // arrive afterwards.
                        if (order.Status != T4.OrderStatus.Complete)
                        {
                            orders.Add(ToOpenOrder(order));

                            orderUpdateTimes[order.UniqueID] = order.Time; // фильтр устаревших обновлений по ордеру
                        }
                    }
                }

                return orders;
            }

            /// <summary>
            /// Serves the PnL cached by Account_PositionUpdate; requests without a position ID and
            /// positions with nothing cached yet fall back to the base calculation.
            /// </summary>
            public override PnL CalculatePnL(PnLRequestParameters parameters)
            {
                if (string.IsNullOrEmpty(parameters.PositionId))
                    return base.CalculatePnL(parameters); // for sl & tp

                if (!positionPnLs.TryGetValue(parameters.PositionId, out var pnl))
                    return base.CalculatePnL(parameters);

                return pnl;
            }

            #endregion account

        #region convert

        /// <summary>
        /// Missing limit or stop prices become NaN, and present ones are converted with PriceToReal
        /// of the order's market. OriginalStatus joins the raw status and change with a separator,
        /// and an order Time left at its default gives a default LastUpdateTime instead of a
        /// converted one.
        /// </summary>
        private MessageOpenOrder ToOpenOrder(T4.API.Order t)
        {
            var oo = new MessageOpenOrder(t.Market.MarketID)
            {
                OrderId = t.UniqueID,
                AccountId = t.Account.AccountID,
                OrderTypeId = ToOrderTypeId(t.PriceType),
                Side = t.BuySell == BuySell.Buy ? Side.Buy : Side.Sell,
                TotalQuantity = t.CurrentVolume,
                FilledQuantity = t.TotalFillVolume,
                Price = t.CurrentLimitPrice.HasValue ? (double)t.Market.PriceToReal(t.CurrentLimitPrice.Value) : double.NaN,

                TriggerPrice = t.CurrentStopPrice.HasValue ? (double)t.Market.PriceToReal(t.CurrentStopPrice.Value) : double.NaN,

                TimeInForce = ToTimeInForce(t.TimeType),

                Status = ToOrderStatus(t),

                OriginalStatus = t.Status + StringTable.StatusSeparator() + t.Change,

                LastUpdateTime = t.Time != default ? TimeZoneInfo.ConvertTimeToUtc(t.Time, serverTimeZone) : default,

                Comment = t.Tag
            };

            return oo;
        }

        /// <summary>
        /// Snapshot of an account for the platform: the balance in the default asset plus
        /// additional info items in the general, trading, margin, warnings and info groups. Decimal
        /// amounts are converted to double, and enum and flag values are sent as their ToString
        /// text.
        /// </summary>
        private static MessageAccount ToMessageAccount(T4.API.Account t)
        {
            var ma = new MessageAccount
            {
                AccountId = t.AccountID,
                AccountName = t.AccountNumber,
                Balance = (double)t.Balance,
                AssetId = StringTable.DefaultAssetId(),
            };

            ma.AccountAdditionalInfo = new List<AdditionalInfoItem>
            {
			    new AdditionalInfoItem
                {
                    GroupInfo = StringTable.GeneralGroup(),
                    Id = StringTable.AvailableCashId(),
                    NameKey = loc.key(StringTable.AvailableCashKey()),
                    DataType = ComparingType.Decimal,
                    Value = (double)t.AvailableCash,
                    FormatingType = AdditionalInfoItemFormatingType.Money,
			    },
                new AdditionalInfoItem
                {
                    GroupInfo = StringTable.GeneralGroup(),
                    Id = StringTable.UplId(),
                    NameKey = loc.key(StringTable.UplKey()),
                    DataType = ComparingType.Decimal,
                    Value = (double)t.UPL,
                    FormatingType = AdditionalInfoItemFormatingType.Money,
			    },
                new AdditionalInfoItem
                {
                    GroupInfo = StringTable.GeneralGroup(),
                    Id = StringTable.OvernightUplId(),
                    NameKey = loc.key(StringTable.OvernightUplKey()),
                    DataType = ComparingType.Decimal,
                    Value = (double)t.OvernightUPL,
                    FormatingType = AdditionalInfoItemFormatingType.Money,
			    },
                new AdditionalInfoItem
                {
                    GroupInfo = StringTable.GeneralGroup(),
                    Id = StringTable.RplId(),
                    NameKey =  loc.key(StringTable.RplKey()),
                    DataType = ComparingType.Decimal,
                    Value = (double)t.RPL,
                    FormatingType = AdditionalInfoItemFormatingType.Money,
			    },
                new AdditionalInfoItem
                {
                    GroupInfo = StringTable.GeneralGroup(),
                    Id = StringTable.PlId(),
                    NameKey =  loc.key(StringTable.PlKey()),
                    DataType = ComparingType.Decimal,
                    Value = (double)t.PL,
                    FormatingType = AdditionalInfoItemFormatingType.Money,
			    },
                new AdditionalInfoItem
                {
                    GroupInfo = StringTable.GeneralGroup(),
                    Id = StringTable.FeesId(),
                    NameKey =loc.key(StringTable.FeesKey()),
                    DataType = ComparingType.Decimal,
                    Value = (double)t.FeesAndCommissions,
                    FormatingType = AdditionalInfoItemFormatingType.Money,
			    },
                new AdditionalInfoItem
                {
                    GroupInfo = StringTable.GeneralGroup(),
                    Id = StringTable.PositionRolloverId(),
                    NameKey = loc.key(StringTable.PositionRolloverKey()),
                    DataType = ComparingType.String,
                    Value = t.PositionRollover.ToString(),
			    },

                new AdditionalInfoItem
                {
                    GroupInfo = StringTable.GeneralGroup(),
                    Id = StringTable.PlRolloverId(),
                    NameKey = loc.key(StringTable.PlRolloverKey()),
                    DataType = ComparingType.String,
                    Value = t.PLRollover.ToString(),
			    },

                new AdditionalInfoItem
                {
                    GroupInfo = StringTable.GeneralGroup(),
                    Id = StringTable.OrderRoutingId(),
                    NameKey =loc.key(StringTable.OrderRoutingKey()),
                    DataType = ComparingType.String,
                    Value = t.OrderRouting.ToString(),
			    },

                new AdditionalInfoItem
                {
                    GroupInfo = StringTable.GeneralGroup(),
                    Id = StringTable.Mode(),
                    NameKey = loc.key(StringTable.Mode()),
                    DataType = ComparingType.String,
                    Value = t.Mode.ToString(),
			    },
                new AdditionalInfoItem
                {
                    GroupInfo = StringTable.TradingInfoGroup(),
                    Id = StringTable.PreTradeDisabledId(),
                    NameKey = loc.key(StringTable.PreTradeDisabledKey()),
                    DataType = ComparingType.String,
                    Value = t.PreTradeDisabled.ToString(),
			    },
                new AdditionalInfoItem
                {
                    GroupInfo = StringTable.TradingInfoGroup(),
                    Id = StringTable.ActiveTimeStartId(),
                    NameKey = loc.key(StringTable.ActiveTimeStartKey()),
                    DataType = ComparingType.String,
                    Value = t.ActiveTimeStart,
			    },
                new AdditionalInfoItem
                {
                    GroupInfo = StringTable.TradingInfoGroup(),
                    Id = StringTable.ActiveTimeStopId(),
                    NameKey = loc.key(StringTable.ActiveTimeStopKey()),
                    DataType = ComparingType.String,
                    Value = t.ActiveTimeStop,
			    },

                new AdditionalInfoItem
                {
                    GroupInfo = StringTable.TradingInfoGroup(),
                    Id = StringTable.DayLossLimitId(),
                    NameKey = loc.key(StringTable.DayLossLimitKey()),
                    DataType = ComparingType.Decimal,
                    Value = (double)t.DayLossLimit,
                    FormatingType = AdditionalInfoItemFormatingType.Money,
			    },
                new AdditionalInfoItem
                {
                    GroupInfo = StringTable.TradingInfoGroup(),
                    Id = StringTable.LossLimitId(),
                    NameKey = loc.key(StringTable.LossLimitKey()),
                    DataType = ComparingType.Decimal,
                    Value = (double)t.LossLimit,
                    FormatingType = AdditionalInfoItemFormatingType.Money,
			    },
                new AdditionalInfoItem
                {
                    GroupInfo = StringTable.TradingInfoGroup(),
                    Id = StringTable.LossLimitPercentId(),
                    NameKey = loc.key(StringTable.LossLimitKey()),
                    DataType = ComparingType.Integer,
                    Value = t.LossLimitPC,
                    FormatingType = AdditionalInfoItemFormatingType.Percent,
			    },
                new AdditionalInfoItem
                {
                    GroupInfo = StringTable.TradingInfoGroup(),
                    Id = StringTable.MaxAccountPositionId(),
                    NameKey = loc.key(StringTable.MaxAccountPositionKey()),
                    DataType = ComparingType.Integer,
                    Value = t.MaxAccountPosition,
			    },
                new AdditionalInfoItem
                {
                    GroupInfo = StringTable.TradingInfoGroup(),
                    Id = StringTable.MaxClipSizeId(),
                    NameKey = loc.key(StringTable.MaxClipSizeKey()),
                    DataType = ComparingType.Integer,
                    Value = t.MaxClipSize,
			    },

                new AdditionalInfoItem
                {
                    GroupInfo = StringTable.TradingInfoGroup(),
                    Id = StringTable.MaxPositionId(),
                    NameKey = loc.key(StringTable.MaxPositionKey()),
                    DataType = ComparingType.Integer,
                    Value = t.MaxPosition,
			    },
                new AdditionalInfoItem
                {
                    GroupInfo = StringTable.TradingInfoGroup(),
                    Id = StringTable.StrategyMaxPositionId(),
                    NameKey = loc.key(StringTable.StrategyMaxPositionKey()),
                    DataType = ComparingType.Integer,
                    Value = t.StrategyMaxPosition,
			    },

                new AdditionalInfoItem
                {
                    GroupInfo = StringTable.TradingInfoGroup(),
                    Id = StringTable.StrategyMaxClipSizeId(),
                    NameKey = loc.key(StringTable.StrategyMaxClipSizeKey()),
                    DataType = ComparingType.Integer,
                    Value = t.StrategyMaxClipSize,
			    },
                new AdditionalInfoItem
                {
                    GroupInfo = StringTable.TradingInfoGroup(),
                    Id = StringTable.MinBalanceId(),
                    NameKey = loc.key(StringTable.MinBalanceKey()),
                    DataType = ComparingType.Integer,
                    Value = t.MinBalance,
			    },
                new AdditionalInfoItem
                {
                    GroupInfo = StringTable.TradingInfoGroup(),
                    Id = StringTable.AccountStatus(),
                    NameKey = loc.key(StringTable.AccountStatus()),
                    DataType = ComparingType.String,
                    Value = t.Status.ToString(),
			    },

                // risk
                new AdditionalInfoItem
                {
                    GroupInfo = StringTable.MarginGroup(),
                    Id = StringTable.Margin(),
                    NameKey = loc.key(StringTable.Margin()),
                    DataType = ComparingType.Decimal,
                    Value = (double)t.Margin,
                    FormatingType = AdditionalInfoItemFormatingType.Money,
			    },
                new AdditionalInfoItem
                {
                    GroupInfo = StringTable.MarginGroup(),
                    Id = StringTable.MarginPercentId(),
                    NameKey = loc.key(StringTable.MarginPercentKey()),
                    DataType = ComparingType.Integer,
                    Value = t.MarginPC,
                    FormatingType = AdditionalInfoItemFormatingType.Percent,
			    },
                new AdditionalInfoItem
                {
                    GroupInfo = StringTable.MarginGroup(),
                    Id = StringTable.OvernightMarginPercentId(),
                    NameKey = loc.key(StringTable.OvernightMarginPercentKey()),
                    DataType = ComparingType.Integer,
                    Value = t.OvernightMarginPC,
                    FormatingType = AdditionalInfoItemFormatingType.Percent,
			    },

                new AdditionalInfoItem
                {
                    GroupInfo = StringTable.WarningsGroup(),
                    Id = StringTable.WarningLossLimitId(),
                    NameKey = loc.key(StringTable.WarningLossLimitKey()),
                    DataType = ComparingType.Integer,
                    Value = t.WarningLossLimit,
                    FormatingType = AdditionalInfoItemFormatingType.Percent,
			    },
                new AdditionalInfoItem
                {
                    GroupInfo = StringTable.WarningsGroup(),
                    Id = StringTable.WarningMarginId(),
                    NameKey = loc.key(StringTable.WarningMarginKey()),
                    DataType = ComparingType.Integer,
                    Value = t.WarningMargin,
                    FormatingType = AdditionalInfoItemFormatingType.Percent,
			    },

                new AdditionalInfoItem
                {
                    GroupInfo = StringTable.WarningsGroup(),
                    Id = StringTable.WarningPlId(),
                    NameKey = loc.key(StringTable.WarningPlKey()),
                    DataType = ComparingType.Integer,
                    Value = t.WarningPL,
                    FormatingType = AdditionalInfoItemFormatingType.Percent,
			    },

                new AdditionalInfoItem
                {
                    GroupInfo = StringTable.WarningsGroup(),
                    Id = StringTable.WarningThresholdLossLimitId(),
                    NameKey = loc.key(StringTable.WarningThresholdLossLimitKey()),
                    DataType = ComparingType.Integer,
                    Value = t.WarningThresholdLossLimit,
                    FormatingType = AdditionalInfoItemFormatingType.Percent,
			    },

                new AdditionalInfoItem
                {
                    GroupInfo = StringTable.WarningsGroup(),
                    Id = StringTable.WarningThresholdMarginId(),
                    NameKey = loc.key(StringTable.WarningThresholdMarginKey()),
                    DataType = ComparingType.Integer,
                    Value = t.WarningThresholdMargin,
                    FormatingType = AdditionalInfoItemFormatingType.Percent,
			    },

                new AdditionalInfoItem
                {
                    GroupInfo = StringTable.WarningsGroup(),
                    Id = StringTable.WarningThresholdPlId(),
                    NameKey = loc.key(StringTable.WarningThresholdPlKey()),
                    DataType = ComparingType.Integer,
                    Value = t.WarningThresholdPL,
                    FormatingType = AdditionalInfoItemFormatingType.Percent,
			    },

                // info
                new AdditionalInfoItem
                {
                    GroupInfo = StringTable.InfoGroup(),
                    Id = StringTable.AccountNumberId(),
                    NameKey = loc.key(StringTable.AccountNumberKey()),
                    DataType = ComparingType.String,
                    Value = t.AccountNumber,
			    },
                new AdditionalInfoItem
                {
                    GroupInfo = StringTable.InfoGroup(),
                    Id = StringTable.AccountDescription(),
                    NameKey = loc.key(StringTable.AccountDescription()),
                    DataType = ComparingType.String,
                    Value = t.Description,
			    },
                new AdditionalInfoItem
                {
                    GroupInfo = StringTable.InfoGroup(),
                    Id = StringTable.FirmParameter(),
                    NameKey = loc.key(StringTable.FirmKey()),
                    DataType = ComparingType.String,
                    Value = t.Firm,
			    },
            };

            return ma;
        }

        /// <summary>
        /// Quantity keeps the sign of Net while Side is derived from it: Net 3 gives Buy with
        /// quantity 3, Net −2 gives Sell with quantity −2. Net 0 would come out as Sell, and both
        /// callers handle flat positions before reaching here.
        /// </summary>
        private static MessageOpenPosition ToOpenPosition(T4.API.Position t)
        {
            return new MessageOpenPosition(t.Market.MarketID)
            {
                PositionId = GetPositionId(t),
                AccountId = t.Account.AccountID,
                Quantity = t.Net,
                OpenPrice = (double)t.Market.PriceToReal(t.AverageOpenPrice),
                Side = t.Net > 0 ? Side.Buy : Side.Sell
            };
        }

        /// <summary>
        /// The position ID is market ID, separator, account ID; ToMessageTrade builds the same
        /// string inline and positionPnLs uses it as its key, so all three must agree.
        /// </summary>
        private static string GetPositionId(T4.API.Position t)
        {
            return t.Market.MarketID + StringTable.PositionIdSeparator() + t.Account.AccountID;
        }

        /// <summary>
        /// Limit, Stop and PricedStop map to their own types; every other price type, Market among
        /// them, reports the market order type.
        /// </summary>
        private static string ToOrderTypeId(T4.PriceType t)
        {
            return t switch
            {
                T4.PriceType.Limit => StringTable.LimitOrderType(),
                T4.PriceType.Stop => StringTable.StopOrderType(),
                T4.PriceType.PricedStop => StringTable.StopLimitOrderType(),
                _ => StringTable.MarketOrderType(),
            };
        }

        /// <summary>
        /// Day, FOK, GTC and GTD map directly; any other time type reports IOC.
        /// </summary>
        private static TimeInForce ToTimeInForce(T4.TimeType v)
        {
            return v switch
            {
                T4.TimeType.Day => TimeInForce.Day,
                T4.TimeType.FOK => TimeInForce.FOK,
                T4.TimeType.GTC => TimeInForce.GTC,
                T4.TimeType.GTD => TimeInForce.GTD,
                _ => TimeInForce.IOC
            };
        }

        /// <summary>
        /// Reverse of ToTimeInForce, used by PlaceOrder; a time-in-force outside the five listed is
        /// sent as Undefined.
        /// </summary>
        private static T4.TimeType ToTimeType(TimeInForce t)
        {
            switch (t)
            {
                case TimeInForce.Day: return T4.TimeType.Day;
                case TimeInForce.FOK: return T4.TimeType.FOK;
                case TimeInForce.GTC: return T4.TimeType.GTC;
                case TimeInForce.GTD: return T4.TimeType.GTD;
                case TimeInForce.IOC: return T4.TimeType.IOC;
                default: return T4.TimeType.Undefined;
            }
        }

        /// <summary>
        /// Complete covers both outcomes and is split by volume: with CurrentVolume 5 and
        /// TotalFillVolume 5 the order is Filled, with 2 filled it is Cancelled. Any status not
        /// listed is reported as Opened.
        /// </summary>
        private static TradingPlatform.BusinessLayer.OrderStatus ToOrderStatus(T4.API.Order order)
        {
            switch (order.Status)
            {
                case T4.OrderStatus.Working:
                    return TradingPlatform.BusinessLayer.OrderStatus.Opened;
                case T4.OrderStatus.Complete:
                    {
                        if (order.CurrentVolume == order.TotalFillVolume)
                            return TradingPlatform.BusinessLayer.OrderStatus.Filled;

                        return TradingPlatform.BusinessLayer.OrderStatus.Cancelled;
                    }
                case T4.OrderStatus.Rejected:
                    return TradingPlatform.BusinessLayer.OrderStatus.Refused;
                case T4.OrderStatus.Held:
                    return TradingPlatform.BusinessLayer.OrderStatus.Inactive;

                default:
                    return TradingPlatform.BusinessLayer.OrderStatus.Opened;
            }
        }

        /// <summary>
        /// Converts a fill using its order's account, side and price type; PositionId uses the same
        /// format as GetPositionId, and the time is converted from the server zone to UTC.
        /// </summary>
        private MessageTrade ToMessageTrade(T4.API.Trade t)
        {
            return new MessageTrade
            {
                TradeId = t.TradeID,
                OrderId = t.Order.UniqueID,
                AccountId = t.Order.Account.AccountID,
                SymbolId = t.Market.MarketID,
                PositionId = t.Market.MarketID + StringTable.PositionIdSeparator() + t.Order.Account.AccountID,
                OrderTypeId = ToOrderTypeId(t.Order.PriceType),
                Price = (double)t.Market.PriceToReal(t.Price),
                Quantity = (double)t.Volume,
                Side = t.Order.BuySell == BuySell.Buy ? Side.Buy : Side.Sell,
                DateTime = TimeZoneInfo.ConvertTimeToUtc(t.Time, serverTimeZone)
            };
        }

        #endregion

        /// <summary>
        /// Pushes a fresh account snapshot whenever account details arrive; attached in
        /// OnConnected.
        /// </summary>
        private void Accounts_AccountDetails(AccountDetailsEventArgs t)
        {
            PushMessage(ToMessageAccount(t.Account));
        }

        /// <summary>
        /// Pushes the same kind of snapshot on per-account updates; attached in GetAccounts.
        /// </summary>
        private void Account_AccountUpdate(AccountUpdateEventArgs k)
        {
            PushMessage(ToMessageAccount(k.Account));
        }

        /// <summary>
        /// A zero net closes the position on the platform and drops its cached PnL; any other net
        /// pushes the position and replaces its PnL.
        /// </summary>
        private void Account_PositionUpdate(PositionUpdateEventArgs k)
        {
            if (k.Position.Net == 0)
            {
                // закрытие позиции
                var q = GetPositionId(k.Position);

                PushMessage(
                    new MessageClosePosition
                    {
                        PositionId = q,
                    });

                positionPnLs.TryRemove(q, out _);

                return;
            }

            // The cached PnL is in the market currency: gross is UPL, fee is FeesAndCommissions
            // and net is their difference, so UPL 150 and fees 4.5 give a net of 145.5.
            PushMessage(ToOpenPosition(k.Position));

            // calculaye PNL
            positionPnLs[GetPositionId(k.Position)] =
                new PnL
                {
                    GrossPnL = new PnLItem
                    {
                        Value = (double)k.Position.UPL,
                        AssetID = k.Position.Market.Currency,
                    },
                    Fee = new PnLItem
                    {
                        Value = (double)k.Position.FeesAndCommissions,
                        AssetID = k.Position.Market.Currency,
                    },
                    NetPnL = new PnLItem
                    {
                        Value = (double)(k.Position.UPL - k.Position.FeesAndCommissions),
                        AssetID = k.Position.Market.Currency,
                    },
                };
        }

        private void Account_OrderUpdate(OrderUpdateEventArgs k)
        {
            var orders = k.Orders;
            foreach (var order in orders)
            {
                // An update whose time is equal to or earlier than the stored one is dropped: with
                // 10:00:05 stored, another 10:00:05 is skipped and 10:00:06 passes. Orders not
                // seen before always pass.
                if (orderUpdateTimes.TryGetValue(order.UniqueID, out DateTime actualTime) && order.Time <= actualTime) // фильтр устаревших обновлений по ордеру
                    continue;

                orderUpdateTimes[order.UniqueID] = order.Time;

                var oo = ToOpenOrder(order);

                // Only the Opened status keeps the order open; Filled, Cancelled, Refused and
                // Inactive all push a MessageCloseOrder for its ID.
                switch (oo.Status)
                {
                    case TradingPlatform.BusinessLayer.OrderStatus.Opened:
                        {
                            PushMessage(oo);
                            break;
                        }

                    default:
                        {
                            PushMessage(new MessageCloseOrder
                            {
                                OrderId = oo.OrderId
                            });
                            break;
                        }
                }

                // в любом случае добавляем в историю ордеров
                var t = new MessageOrderHistory(oo);

                // Every accepted update, open or closed, is also pushed as an order history entry.
                PushMessage(t);
            }
        }

        /// <summary>
        /// Each fill reported for the account becomes a platform trade, built the same way
        /// GetPendingOrders builds earlier fills.
        /// </summary>
        private void Account_OrderTrade(OrderTradeEventArgs k)
        {
            // история сделок
            foreach (var t in k.Trades)
            {
                PushMessage(ToMessageTrade(t));
            }
        }

        #endregion portfolio

        #region trades

        /// <summary>
        /// Resolves market and account, maps side and time-in-force, then sends one SubmitOrder
        /// whose price arguments depend on the order type ID. Success means the order was
        /// submitted; its later state arrives through Account_OrderUpdate.
        /// </summary>
        public override TradingOperationResult PlaceOrder(PlaceOrderRequestParameters parameters)
        {
            var market = host.MarketData.GetMarket(parameters.SymbolId);
            if (market == null)
                return TradingOperationResult.CreateError(parameters.RequestId, StringTable.SymbolNotFoundMessage());

            var account = host.Accounts.FirstOrDefault(c => c.AccountID == parameters.Account.Id);
            if (account == null)
                return TradingOperationResult.CreateError(parameters.RequestId, StringTable.AccountNotFoundMessage());

            var side = parameters.Side == Side.Buy ? BuySell.Buy : BuySell.Sell;
            var timeType = ToTimeType(parameters.TimeInForce);

            T4.API.Order order;

            var orderTypeId = parameters.OrderTypeId;
            // In each call the first price is the limit price and the second the stop price, both
            // converted with RealToPrice; Market sends neither and Stop only the stop. Quantity is
            // cast to int, so 2.9 becomes 2.
            if (orderTypeId == StringTable.MarketOrderType())
                order = host.SubmitOrder(account, market, side, T4.PriceType.Market, timeType, (int)parameters.Quantity, null, null, parameters.Comment);
            else if (orderTypeId == StringTable.LimitOrderType())
                order = host.SubmitOrder(account, market, side, T4.PriceType.Limit, timeType, (int)parameters.Quantity, market.RealToPrice((decimal)parameters.Price), null, parameters.Comment);
            else if (orderTypeId == StringTable.StopOrderType())
                order = host.SubmitOrder(account, market, side, T4.PriceType.Stop, timeType, (int)parameters.Quantity, null, market.RealToPrice((decimal)parameters.TriggerPrice), parameters.Comment);
            else if (orderTypeId == StringTable.StopLimitOrderType())
                order = host.SubmitOrder(account, market, side, T4.PriceType.PricedStop, timeType, (int)parameters.Quantity, market.RealToPrice((decimal)parameters.Price), market.RealToPrice((decimal)parameters.TriggerPrice), parameters.Comment);
            else
                return TradingOperationResult.CreateError(parameters.RequestId, StringTable.UnsupportedOrderTypeMessage());

            return TradingOperationResult.CreateSuccess(parameters.RequestId, order.UniqueID);
        }

        public override TradingOperationResult ModifyOrder(ModifyOrderRequestParameters parameters)
        {
            var account = host.Accounts.FirstOrDefault(c => c.AccountID == parameters.Account.Id);

            if (account == null)
                return TradingOperationResult.CreateError(parameters.RequestId, StringTable.AccountNotFoundMessage());

            // The order must be in the account's own Orders list; an ID belonging to another
            // account is reported as not found.
            var order = account.Orders.FirstOrDefault(c => c.UniqueID == parameters.OrderId);

            if (order == null)
                return TradingOperationResult.CreateError(parameters.RequestId, StringTable.OrderNotFoundMessage());

            // Revises only quantity and prices; which prices are sent follows the order type ID in
            // the request, and the quantity is cast to int as in PlaceOrder.
            var orderTypeId = parameters.OrderTypeId;
            if (orderTypeId == StringTable.MarketOrderType())
                host.ReviseOrder(order, (int)parameters.Quantity, null, null);
            else if (orderTypeId == StringTable.LimitOrderType())
                host.ReviseOrder(order, (int)parameters.Quantity, order.Market.RealToPrice((decimal)parameters.Price), null);
            else if (orderTypeId == StringTable.StopOrderType())
                host.ReviseOrder(order, (int)parameters.Quantity, null, order.Market.RealToPrice((decimal)parameters.TriggerPrice));
            else if (orderTypeId == StringTable.StopLimitOrderType())
                host.ReviseOrder(order, (int)parameters.Quantity, order.Market.RealToPrice((decimal)parameters.Price), order.Market.RealToPrice((decimal)parameters.TriggerPrice));
            else
                return TradingOperationResult.CreateError(parameters.RequestId, StringTable.UnsupportedOrderTypeMessage());

            // нет order.UniqueID
            return TradingOperationResult.CreateSuccess(parameters.RequestId);
        }

        /// <summary>
        /// Sends the pull request and reports success at once with the order's UniqueID; the close
        /// itself arrives later through Account_OrderUpdate.
        /// </summary>
        public override TradingOperationResult CancelOrder(CancelOrderRequestParameters parameters)
        {
            var account = host.Accounts.FirstOrDefault(c => c.AccountID == parameters.Order.Account.Id);

            if (account == null)
                return TradingOperationResult.CreateError(parameters.RequestId, StringTable.AccountNotFoundMessage());

            var order = account.Orders.FirstOrDefault(c => c.UniqueID == parameters.OrderId);

            if (order == null)
                return TradingOperationResult.CreateError(parameters.RequestId, StringTable.OrderNotFoundMessage());

            host.PullOrder(order);

            return TradingOperationResult.CreateSuccess(parameters.RequestId, order.UniqueID);
        }

        /// <summary>
        /// Submits one order with an undefined side and the ThisContract price type for the
        /// position's market and account, and returns that order's UniqueID; the resulting position
        /// change arrives through Account_PositionUpdate.
        /// </summary>
        public override TradingOperationResult ClosePosition(ClosePositionRequestParameters parameters)
        {
            // https://t4api.pm/user_manual/#closing_a_position

            var market = host.MarketData.GetMarket(parameters.Position.Symbol.Id);
            if (market == null)
                return TradingOperationResult.CreateError(parameters.RequestId, StringTable.SymbolNotFoundMessage());

            var account = host.Accounts.FirstOrDefault(c => c.AccountID == parameters.Position.Account.Id);
            if (account == null)
                return TradingOperationResult.CreateError(parameters.RequestId, StringTable.AccountNotFoundMessage());

            var order = host.SubmitOrder(account, market, BuySell.Undefined, T4.PriceType.ThisContract, 0, null);

            return TradingOperationResult.CreateSuccess(parameters.RequestId, order.UniqueID);
        }
        #endregion trades

        /// <summary>
        /// Maps each login result to its message; a result without a case, or a value outside the
        /// enum, falls back to the enum's name or number through ToString.
        /// </summary>
        private static string ConvertLoginResult(LoginResult t)
        {
            return t switch
            {
                LoginResult.Success => StringTable.LoginSuccess(),
                LoginResult.BadUsername => StringTable.LoginBadUsername(),
                LoginResult.BadPassword => StringTable.LoginBadPassword(),
                LoginResult.PinRequired => StringTable.LoginPinRequired(),
                LoginResult.ZeroRedundantConnectionsInPool => StringTable.LoginNoRedundantConnections(),
                LoginResult.BadIPAddress => StringTable.LoginBadIPAddress(),
                LoginResult.BadLicense => StringTable.LoginBadLicense(),
                LoginResult.BadProgram => StringTable.LoginBadProgram(),
                LoginResult.BadHardware => StringTable.LoginBadHardware(),
                LoginResult.BadPin => StringTable.LoginBadPin(),
                LoginResult.ConnectionFailed => StringTable.LoginConnectionFailed(),
                LoginResult.InvalidVersion => StringTable.LoginInvalidVersion(),
                LoginResult.InProgress => StringTable.LoginInProgress(),
                LoginResult.AdaptorDisabled => StringTable.LoginAdaptorDisabled(),
                LoginResult.BadGatewayAccess => StringTable.LoginBadGatewayAccess(),
                LoginResult.AuthenticationServerBufferFull => StringTable.LoginAuthServerBufferFull(),
                LoginResult.AuthenticationServerCommunicationFailed => StringTable.LoginAuthServerCommunicationFailed(),
                LoginResult.AuthenticationServerMaxClientsExceeded => StringTable.LoginAuthServerMaxClientsExceeded(),
                LoginResult.BadOS => StringTable.LoginBadOS(),
                LoginResult.BadAuthenticationServerAccess => StringTable.LoginBadAuthServerAccess(),
                LoginResult.SystemError => StringTable.LoginSystemError(),
                LoginResult.BadAuthenticationServerUsername => StringTable.LoginBadAuthServerUsername(),
                LoginResult.BadAuthenticationServerPassword => StringTable.LoginBadAuthServerPassword(),
                LoginResult.BadAccountPin => StringTable.LoginBadAccountPin(),
                _ => t.ToString(),
            };
        }
    }
}
