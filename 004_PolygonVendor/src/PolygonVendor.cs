/*
 * Connects the trading platform to Polygon's REST and WebSocket services. Connect opens up to
 * three sockets (stocks, forex, crypto), chosen in the connection settings, and waits for each to
 * report connected and then authenticated; OnConnected then starts the day-bar and news background
 * work. Symbol search and lookup fill the shared symbols cache by ticker. History loading,
 * subscriptions and the day-bar manager all read that cache, so a symbol must first pass through
 * SearchSymbols or GetNonFixedSymbol. Live frames from every socket go through OnMessageReceived
 * to ProcessMessage, which updates the connection counters, routes forex and crypto pairs back to
 * symbol ids through pairToSymbolId, and pushes quotes, trades, order books and day bars.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Net.NetworkInformation;
using System.Security.Authentication;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Newtonsoft.Json;
using PolygonVendor.RestApi;
using SuperSocket.ClientEngine;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;
using WebSocket4Net;

namespace PolygonVendor
{
	/// <summary>
	/// Expected call order is Connect, then OnConnected, then symbol lookup and subscriptions, then
	/// Disconnect. OnConnected creates dayBarProcessor and newsUpdater, and several members use
	/// them without a null check.
	/// </summary>
	public sealed class PolygonVendor : Vendor
	{
		private const string ConnectionName = "Polygon";

		private const string AccessTokenSetting = "Access Token";

		private const string StocksSocketTypeSetting = "Stocks socket type";

		private const string ForexSocketTypeSetting = "Forex socket type";

		private const string CryptoSocketTypeSetting = "Crypto socket type";

		private const string DateFormat = "yyyy-MM-dd";

		private const string GeneralGroup = "#10.General";

		private const string CompanyInfoGroup = "#50.Company info";

		/// <summary>
		/// How many times LoadStockTicks may shift its quote window one full range further back
		/// while looking for a quote at or before a trade. After that the trade keeps no aggressor
		/// flag and an error is logged.
		/// </summary>
		private const int MaxQuoteRequestAttempts = 10;

		/// <summary>
		/// Set by Connect from the password setting and passed to every REST call and to each
		/// socket's auth request. If the setting is absent, the previous value is kept.
		/// </summary>
		private string apiKey;

		/// <summary>
		/// Ticker-keyed cache of symbol records, filled by SearchSymbols and GetNonFixedSymbol and
		/// read concurrently by LoadHistory, the subscribe methods and the day-bar manager. A
		/// ticker missing from it makes those calls return empty or do nothing.
		/// </summary>
		private readonly ConcurrentDictionary<string, PolygonSymbol> symbols;

		/// <summary>
		/// Maps the pair strings built in SubscribeSymbol to the platform symbol id. Forex and
		/// crypto socket messages carry only a pair, so ProcessMessage drops any pair not
		/// registered here.
		/// </summary>
		private readonly ConcurrentDictionary<string, string> pairToSymbolId;

		/// <summary>
		/// Each socket field stays null when its plan is None. Connect creates it, Disconnect
		/// clears it, and Ping and the subscribe methods skip it while null.
		/// </summary>
		private WebSocket stocksSocket;

		private WebSocket forexSocket;

		private WebSocket cryptoSocket;

		/// <summary>
		/// Created only at the end of a successful Connect and reused by every Ping.
		/// </summary>
		private Ping pingSender;

		/// <summary>
		/// Collects live stock quotes so that later live stock trades can be given a buy or sell
		/// flag against the latest bid and ask.
		/// </summary>
		private AggressorFlagCalculator aggressorFlagCalculator;

		/// <summary>
		/// Set by ProcessMessage from an error-type status message. Connect stops waiting and fails
		/// with it, and Ping reports Disconnected while it is non-empty.
		/// </summary>
		private string connectionError;

		/// <summary>
		/// Counts connection status messages across all sockets, because all three share
		/// OnMessageReceived. Connect waits until it equals the number of sockets it opened.
		/// </summary>
		private int connectedCount;

		/// <summary>
		/// Counts authentication status messages across all sockets; Connect waits for it the same
		/// way after sending the API key.
		/// </summary>
		private int authenticatedCount;

		/// <summary>
		/// Created in OnConnected to stop the day-bar update loop; Disconnect cancels it.
		/// </summary>
		private CancellationTokenSource cancellationTokenSource;

		/// <summary>
		/// Created in OnConnected. SubscribeSymbol and ProcessMessage call it directly, so they
		/// need OnConnected to have run.
		/// </summary>
		private DayBarUpdateManager dayBarProcessor;

		/// <summary>
		/// News items seen by ProcessNews, keyed by article id, so GetNewsArticleContent can return
		/// their description without another request.
		/// </summary>
		private readonly ConcurrentDictionary<string, NewsResponseObj> newsById;

		/// <summary>
		/// Created in OnConnected; the news subscribe methods forward to it without a null check.
		/// </summary>
		private NewsRealtimeByTimerUpdater newsUpdater;

		/// <summary>
		/// Describes the vendor to the platform: a default connection and the settings form.
		/// Connect reads these settings back by the same group and item keys, so a key changed here
		/// must also change there.
		/// </summary>
		public static VendorMetaData GetVendorMetaData()
		{
			return new VendorMetaData
			{
				VendorName = a.g.냯(),
				VendorDescription = a.g.냬(),
				GetDefaultConnections = () => new List<ConnectionInfo>
				{
					CreateDefaultConnectionInfo(typeof(PolygonVendor).Assembly, a.g.냯(), a.g.냯(), a.g.낒낺(), null, false, ConnectionState.Disconnected, null, null, null)
				},
				GetConnectionParameters = () =>
				{
					// The integer values match the ApiPlan members, and Connect casts the selected
					// value back. 0 means no socket is opened. Only stocks offer a delayed plan;
					// forex and crypto offer only None or real time.
					List<SelectItem> stocksSocketTypes = new List<SelectItem>
					{
						new SelectItem(Models.ApiPlan.None.GetDescription(), 0),
						new SelectItem(Models.ApiPlan.Delayed.GetDescription(), 1),
						new SelectItem(Models.ApiPlan.RealTime.GetDescription(), 2)
					};
					List<SelectItem> socketTypes = new List<SelectItem>
					{
						new SelectItem(Models.ApiPlan.None.GetDescription(), 0),
						new SelectItem(Models.ApiPlan.RealTime.GetDescription(), 2)
					};
					// Each selector defaults to the first item of its list, which is None, so a
					// fresh connection opens no socket until a plan is chosen.
					return new List<SettingItem>
					{
						new SettingItemGroup(a.g.냂(), new List<SettingItem>
						{
							new SettingItemPassword(a.g.낤(), new PasswordHolder(string.Empty, true, a.g.낗()), 0)
						}, 0),
						new SettingItemGroup(a.g.너(), new List<SettingItem>
						{
							new SettingItemSelectorLocalized(a.g.난(), stocksSocketTypes.First(), stocksSocketTypes, 0),
							new SettingItemSelectorLocalized(a.g.냣(), socketTypes.First(), socketTypes, 0),
							new SettingItemSelectorLocalized(a.g.넎(), socketTypes.First(), socketTypes, 0)
						}, 0)
					};
				}
			};
		}

		/// <summary>
		/// Runs once before the type is first used. It calls the signature check on the platform
		/// core assembly and on this assembly, then the integrity check on both. If any of these
		/// throws, the type initializer fails and the vendor cannot be constructed.
		/// </summary>
		static PolygonVendor()
		{
			Helpers.SignatureVerifier.EnsureSigned(typeof(TradingPlatform.BusinessLayer.Core).Assembly.Location);
			Helpers.SignatureVerifier.EnsureSigned(typeof(PolygonVendor).Assembly.Location);
			Helpers.AssemblyIntegrityChecker.Verify(typeof(TradingPlatform.BusinessLayer.Core).Assembly, typeof(PolygonVendor).Assembly);
		}

		/// <summary>
		/// Only the dictionaries are created here; sockets, the calculator and the background
		/// workers come from Connect and OnConnected.
		/// </summary>
		public PolygonVendor()
		{
			symbols = new ConcurrentDictionary<string, PolygonSymbol>();
			pairToSymbolId = new ConcurrentDictionary<string, string>();
			newsById = new ConcurrentDictionary<string, NewsResponseObj>();
		}

		/// <summary>
		/// Runs in phases on the calling thread. It reads the settings, opens the selected sockets,
		/// waits until all are open, waits for a connected status from each, sends the API key on
		/// each, and waits for an authenticated status from each. Every wait checks the
		/// cancellation token and returns Cancelled. A socket found Closed, or an error status
		/// recorded in connectionError, ends the call with Fail. With no plan selected, the list is
		/// empty, every wait passes at once, and the connection succeeds with no sockets.
		/// </summary>
		public override ConnectionResult Connect(ConnectRequestParameters connectRequestParameters)
		{
			if (!NetworkInterface.GetIsNetworkAvailable())
			{
				return ConnectionResult.CreateFail(loc._(a.g.납(), null, a.g.낷()));
			}
			SettingItem itemByPath = connectRequestParameters.ConnectionSettings.GetItemByPath(a.g.냂(), a.g.낤());
			if (itemByPath != null)
			{
				apiKey = ((PasswordHolder)itemByPath.Value).Password;
			}
			// An empty key fails before any socket is created.
			if (string.IsNullOrEmpty(apiKey))
			{
				return ConnectionResult.CreateFail(loc._(a.g.냭(), null, a.g.낷()));
			}
			// Each plan stays None when its setting is absent from the connection settings.
			Models.ApiPlan stocksSocketType = Models.ApiPlan.None;
			itemByPath = connectRequestParameters.ConnectionSettings.GetItemByPath(a.g.너(), a.g.난());
			if (itemByPath != null)
			{
				stocksSocketType = (Models.ApiPlan)((SelectItem)itemByPath.Value).Value;
			}
			Models.ApiPlan forexSocketType = Models.ApiPlan.None;
			itemByPath = connectRequestParameters.ConnectionSettings.GetItemByPath(a.g.너(), a.g.냣());
			if (itemByPath != null)
			{
				forexSocketType = (Models.ApiPlan)((SelectItem)itemByPath.Value).Value;
			}
			Models.ApiPlan cryptoSocketType = Models.ApiPlan.None;
			itemByPath = connectRequestParameters.ConnectionSettings.GetItemByPath(a.g.너(), a.g.넎());
			if (itemByPath != null)
			{
				cryptoSocketType = (Models.ApiPlan)((SelectItem)itemByPath.Value).Value;
			}
			connectRequestParameters.ConnectingProgress.Report(a.g.냤());
			List<WebSocket> list = new List<WebSocket>();
			// ApiPlan value 0 is None, so a socket is created only for a chosen plan. The delayed
			// stocks plan selects a different endpoint from the real-time one. All three sockets
			// allow TLS 1.0 to 1.2 and share OnMessageReceived, but each has its own error
			// handler.
			if (stocksSocketType != 0)
			{
				stocksSocket = new WebSocket((stocksSocketType == Models.ApiPlan.Delayed) ? a.g.낙() : a.g.냡(), a.g.낗(), null, null, a.g.낗(), a.g.낗(), WebSocketVersion.None, null, SslProtocols.Tls | SslProtocols.Tls11 | SslProtocols.Tls12, 0);
				stocksSocket.MessageReceived += OnMessageReceived;
				stocksSocket.Error += OnStocksSocketError;
				stocksSocket.Open();
				list.Add(stocksSocket);
			}
			if (forexSocketType != 0)
			{
				forexSocket = new WebSocket(a.g.냕(), a.g.낗(), null, null, a.g.낗(), a.g.낗(), WebSocketVersion.None, null, SslProtocols.Tls | SslProtocols.Tls11 | SslProtocols.Tls12, 0);
				forexSocket.MessageReceived += OnMessageReceived;
				forexSocket.Error += OnForexSocketError;
				forexSocket.Open();
				list.Add(forexSocket);
			}
			if (cryptoSocketType != 0)
			{
				cryptoSocket = new WebSocket(a.g.냀(), a.g.낗(), null, null, a.g.낗(), a.g.낗(), WebSocketVersion.None, null, SslProtocols.Tls | SslProtocols.Tls11 | SslProtocols.Tls12, 0);
				cryptoSocket.MessageReceived += OnMessageReceived;
				cryptoSocket.Error += OnCryptoSocketError;
				cryptoSocket.Open();
				list.Add(cryptoSocket);
			}
			// Loops until every created socket reports Open. Closed here means the open attempt
			// failed. Checking in stocks, forex, crypto order means the first closed socket
			// decides the failure message.
			while (list.Any((WebSocket m) => m.State != WebSocketState.Open))
			{
				if (connectRequestParameters.CancellationToken.IsCancellationRequested)
				{
					return ConnectionResult.CreateCancelled(a.g.냞());
				}
				if (stocksSocket != null && stocksSocket.State == WebSocketState.Closed)
				{
					return ConnectionResult.CreateFail(a.g.냼());
				}
				if (forexSocket != null && forexSocket.State == WebSocketState.Closed)
				{
					return ConnectionResult.CreateFail(a.g.넄());
				}
				if (cryptoSocket != null && cryptoSocket.State == WebSocketState.Closed)
				{
					return ConnectionResult.CreateFail(a.g.냮());
				}
			}
			// Connected status messages arrive through OnMessageReceived on socket threads and
			// raise connectedCount; an error status sets connectionError and ends the wait early.
			// Example: with stocks and crypto selected, list.Count is 2, and the loop ends after
			// the second connected status.
			while (connectedCount < list.Count && string.IsNullOrEmpty(connectionError))
			{
				if (connectRequestParameters.CancellationToken.IsCancellationRequested)
				{
					return ConnectionResult.CreateCancelled(a.g.냞());
				}
			}
			if (!string.IsNullOrEmpty(connectionError))
			{
				return ConnectionResult.CreateFail(connectionError);
			}
			connectRequestParameters.ConnectingProgress.Report(a.g.냴());
			// A socket can drop between the waits, so each one is checked again before its auth
			// request is sent. A socket that is no longer open fails the connection.
			if (stocksSocket != null)
			{
				if (stocksSocket.State == WebSocketState.Open)
				{
					Helpers.WebSocketExtensions.SendMessage(stocksSocket, new PolygonAuthRequest
					{
						Params = apiKey
					});
				}
				else
				{
					return ConnectionResult.CreateFail(a.g.냖());
				}
			}
			if (forexSocket != null)
			{
				if (forexSocket.State == WebSocketState.Open)
				{
					Helpers.WebSocketExtensions.SendMessage(forexSocket, new PolygonAuthRequest
					{
						Params = apiKey
					});
				}
				else
				{
					return ConnectionResult.CreateFail(a.g.냄());
				}
			}
			if (cryptoSocket != null)
			{
				if (cryptoSocket.State == WebSocketState.Open)
				{
					Helpers.WebSocketExtensions.SendMessage(cryptoSocket, new PolygonAuthRequest
					{
						Params = apiKey
					});
				}
				else
				{
					return ConnectionResult.CreateFail(a.g.냋());
				}
			}
			// Same pattern as the connected wait, but counted by the authentication statuses.
			while (authenticatedCount < list.Count && string.IsNullOrEmpty(connectionError))
			{
				if (connectRequestParameters.CancellationToken.IsCancellationRequested)
				{
					return ConnectionResult.CreateCancelled(a.g.냞());
				}
			}
			if (!string.IsNullOrEmpty(connectionError))
			{
				return ConnectionResult.CreateFail(connectionError);
			}
			// These are created only after authentication succeeded; Ping and live stock trade
			// handling rely on them.
			pingSender = new Ping();
			aggressorFlagCalculator = new AggressorFlagCalculator();
			return ConnectionResult.CreateSuccess(a.g.낗());
		}

		/// <summary>
		/// Cancels the day-bar loop, then detaches the handlers before closing each socket so
		/// frames arriving during shutdown are not processed. The fields are set to null so Ping
		/// and the subscribe methods treat the sockets as absent.
		/// </summary>
		public override void Disconnect()
		{
			base.Disconnect();
			cancellationTokenSource?.Cancel();
			if (stocksSocket != null)
			{
				stocksSocket.MessageReceived -= OnMessageReceived;
				stocksSocket.Error -= OnStocksSocketError;
				stocksSocket.Close();
				stocksSocket.Dispose();
				stocksSocket = null;
			}
			if (forexSocket != null)
			{
				forexSocket.MessageReceived -= OnMessageReceived;
				forexSocket.Error -= OnForexSocketError;
				forexSocket.Close();
				forexSocket.Dispose();
				forexSocket = null;
			}
			if (cryptoSocket != null)
			{
				cryptoSocket.MessageReceived -= OnMessageReceived;
				cryptoSocket.Error -= OnCryptoSocketError;
				cryptoSocket.Close();
				cryptoSocket.Dispose();
				cryptoSocket = null;
			}
			if (pingSender != null)
			{
				pingSender.Dispose();
				pingSender = null;
			}
			aggressorFlagCalculator?.Dispose();
			newsUpdater?.Dispose();
		}

		/// <summary>
		/// Reports Disconnected unless no error status is recorded, the network is up, and every
		/// created socket is Open. Only then does it send an ICMP echo with a one-second timeout; a
		/// successful reply gives Connected with the round-trip time. Any exception, including one
		/// from a pingSender that was never created, is logged, and the result stays Disconnected.
		/// </summary>
		public override PingResult Ping()
		{
			PingResult pingResult = new PingResult
			{
				State = PingEnum.Disconnected
			};
			if (!string.IsNullOrEmpty(connectionError))
			{
				return pingResult;
			}
			if (!NetworkInterface.GetIsNetworkAvailable())
			{
				return pingResult;
			}
			if (stocksSocket != null && stocksSocket.State != WebSocketState.Open)
			{
				return pingResult;
			}
			if (forexSocket != null && forexSocket.State != WebSocketState.Open)
			{
				return pingResult;
			}
			if (cryptoSocket != null && cryptoSocket.State != WebSocketState.Open)
			{
				return pingResult;
			}
			try
			{
				PingOptions options = new PingOptions
				{
					DontFragment = true
				};
				string s = a.g.낟();
				byte[] bytes = Encoding.ASCII.GetBytes(s);
				int timeout = 1000;
				PingReply pingReply = pingSender.Send(a.g.냆(), timeout, bytes, options);
				if (pingReply.Status == IPStatus.Success)
				{
					pingResult.PingTime = TimeSpan.FromMilliseconds(pingReply.RoundtripTime);
					pingResult.State = PingEnum.Connected;
					return pingResult;
				}
			}
			catch (Exception ex)
			{
				TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(ex, null, LoggingLevel.Error);
			}
			return pingResult;
		}

		public override void OnConnected(CancellationToken token)
		{
			base.OnConnected(token);
			// The lookup delegate reads the symbols cache and returns null for a null or unknown
			// id. The manager therefore sees only symbols found by search or GetNonFixedSymbol.
			dayBarProcessor = new DayBarUpdateManager
			{
				GetSymbolAction = delegate(string m)
				{
					if (m == null)
					{
						return null;
					}
					symbols.TryGetValue(m, out var value);
					return value;
				},
				ApiKey = apiKey,
				DayBarUpdated = PushMessage
			};
			dayBarProcessor.Initialize();
			cancellationTokenSource = new CancellationTokenSource();
			CancellationToken updateToken = cancellationTokenSource.Token;
			// Calls UpdateOutdated about every 500 ms until Disconnect cancels the token.
			// Cancellation makes the Wait throw, which ends the task.
			Task.Factory.StartNew(delegate
			{
				while (!updateToken.IsCancellationRequested)
				{
					dayBarProcessor?.UpdateOutdated();
					Task.Delay(500, updateToken).Wait(updateToken);
				}
			}, updateToken);
			// Given PushMessage, this class's GetNews and a five-minute interval;
			// SubscribeNewsUpdates and UnsubscribeNewsUpdates forward to it.
			newsUpdater = new NewsRealtimeByTimerUpdater(PushMessage, GetNews, TimeSpan.FromMinutes(5.0));
		}

		/// <summary>
		/// Two fixed rules: the first is off and the second is on.
		/// </summary>
		public override IList<MessageRule> GetRules(CancellationToken token)
		{
			return new List<MessageRule>
			{
				new MessageRule
				{
					Name = a.g.냘(),
					Value = false
				},
				new MessageRule
				{
					Name = a.g.날(),
					Value = true
				}
			};
		}

		public override bool AllowNonFixedList => true;

		/// <summary>
		/// Types offered for search. Only those mapped in GetMarket or GetTickerType narrow the
		/// REST query; the rest search with an empty market and an empty type.
		/// </summary>
		public override MessageSymbolTypes GetSymbolTypes(CancellationToken token)
		{
			return new MessageSymbolTypes
			{
				SymbolTypes = new List<SymbolType>
				{
					SymbolType.Equities,
					SymbolType.Futures,
					SymbolType.ETF,
					SymbolType.Bonds,
					SymbolType.Options,
					SymbolType.Indexes,
					SymbolType.Forex,
					SymbolType.Crypto,
					SymbolType.Unknown
				}
			};
		}

		/// <summary>
		/// Starts with two fixed entries whose ids are the market values GetMarket returns for
		/// Forex and Crypto. It then adds each stock exchange from REST, using its MIC, or its code
		/// when the MIC is null. Cancellation returns the list built so far.
		/// </summary>
		public override IList<MessageExchange> GetExchanges(CancellationToken token)
		{
			List<MessageExchange> list = new List<MessageExchange>
			{
				new MessageExchange
				{
					Id = a.g.남(),
					ExchangeName = a.g.남().ToUpperInvariant()
				},
				new MessageExchange
				{
					Id = a.g.낺(),
					ExchangeName = a.g.낺().ToUpperInvariant()
				}
			};
			foreach (PolygonStockExchange item in PolygonRestClient.GetStockExchanges(apiKey))
			{
				if (token.IsCancellationRequested)
				{
					return list;
				}
				list.Add(new MessageExchange
				{
					Id = (item.Mic ?? item.Code),
					ExchangeName = item.Name
				});
			}
			return list;
		}

		/// <summary>
		/// Starts one background task per symbol type and exchange. All tasks add to one shared
		/// list and to the symbols cache, and the call blocks until every task has finished.
		/// </summary>
		public override IList<MessageSymbolInfo> SearchSymbols(SearchSymbolsRequestParameters requestParameters)
		{
			List<MessageSymbolInfo> list = new List<MessageSymbolInfo>();
			List<Task> list2 = new List<Task>();
			foreach (SymbolType symbolType in requestParameters.SymbolTypes)
			{
				string market = GetMarket(symbolType);
				string tickerType = GetTickerType(symbolType);
				IList<string> exchangeIds;
				// Forex and crypto markets ignore the chosen exchanges and run a single query with
				// an empty exchange; other types run one query per exchange id. Example: Equities
				// and Crypto with three exchange ids start four tasks.
				if (market == a.g.낺() || market == a.g.남())
				{
					exchangeIds = new string[1]
					{
						string.Empty
					};
				}
				else
				{
					exchangeIds = requestParameters.ExchangeIds;
				}
				foreach (string exchange in exchangeIds)
				{
					list2.Add(Task.Factory.StartNew(delegate
					{
						try
						{
							// Requests up to 1000 tickers per page and follows NextUrl until the
							// server stops returning one. An exception is logged and skips that
							// task's remaining pages, leaving partial results.
							SymbolsResponse response = PolygonRestClient.GetTickers(apiKey, requestParameters.FilterName, exchange, market, tickerType, 1000);
							string nextUrl = response.NextUrl;
							ProcessSearchResults(requestParameters, list, response);
							while (!string.IsNullOrEmpty(nextUrl))
							{
								response = PolygonRestClient.GetFromUri<SymbolsResponse>(response.NextUrl, apiKey);
								nextUrl = response.NextUrl;
								ProcessSearchResults(requestParameters, list, response);
							}
						}
						catch (Exception ex)
						{
							TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(a.g.낒낚() + ex.Message, LoggingLevel.System);
						}
					}));
				}
			}
			// After all tasks finish, keeps the first result per Id, since overlapping queries can
			// return the same ticker.
			Task.WaitAll(list2.ToArray());
			return list.GroupBy((MessageSymbolInfo m) => m.Id).Select((IGrouping<string, MessageSymbolInfo> m) => m.First()).ToList();
		}

		/// <summary>
		/// Runs on several tasks at once. symbols is a ConcurrentDictionary, and the shared result
		/// list is locked for each add. Results whose derived SymbolType was not requested are
		/// neither returned nor cached.
		/// </summary>
		private void ProcessSearchResults(SearchSymbolsRequestParameters m, List<MessageSymbolInfo> n, SymbolsResponse o)
		{
			if (o.Results == null)
			{
				return;
			}
			foreach (PolygonSymbol polygonSymbol in o.Results)
			{
				MessageSymbolInfo messageSymbolInfo = new MessageSymbolInfo(polygonSymbol.Ticker);
				FillSymbolInfo(messageSymbolInfo, polygonSymbol);
				if (m.SymbolTypes.Contains(messageSymbolInfo.SymbolType))
				{
					symbols[polygonSymbol.Ticker] = polygonSymbol;
					lock (n)
					{
						n.Add(messageSymbolInfo);
					}
				}
			}
		}

		/// <summary>
		/// Uses the cache first. On a miss it queries tickers filtered by the id with a limit of
		/// one, accepts only an exact ticker match, and caches it. A null response, a zero count or
		/// no exact match returns null.
		/// </summary>
		public override MessageSymbol GetNonFixedSymbol(GetSymbolRequestParameters requestParameters)
		{
			if (!symbols.TryGetValue(requestParameters.SymbolId, out var value))
			{
				SymbolsResponse response = PolygonRestClient.GetTickers(apiKey, requestParameters.SymbolId, string.Empty, string.Empty, string.Empty, 1);
				if (response == null)
				{
					return null;
				}
				if (response.Count == 0)
				{
					return null;
				}
				value = response.Results.FirstOrDefault((PolygonSymbol m) => m.Ticker == requestParameters.SymbolId);
				if (value == null)
				{
					return null;
				}
				symbols[value.Ticker] = value;
			}
			MessageSymbol messageSymbol = new MessageSymbol(value.Ticker);
			FillSymbol(messageSymbol, value);
			return messageSymbol;
		}

		/// <summary>
		/// Sets the tick size, quoting asset and identifiers per market. Each currency is pushed as
		/// an asset before the symbol refers to it.
		/// </summary>
		private void FillSymbol(MessageSymbol m, PolygonSymbol n)
		{
			FillSymbolInfo(m, n);
			m.SymbolAdditionalInfo = new List<AdditionalInfoItem>();
			double variableTick = 0.0;
			string market = n.Market;
			// Stocks market, the value GetMarket gives Equities: cent tick, a REST company-details
			// request, and the listing currency as quoting asset.
			if (market == a.g.낚())
			{
				variableTick = 0.01;
				LoadTickerDetails(m);
				this.PushMessage(new MessageAsset
				{
					Id = n.CurrencyName,
					Name = n.CurrencyName,
					MinimumChange = 0.01
				});
				m.QuotingCurrencyAssetID = n.CurrencyName;
			}
			else if (market == a.g.낦() || market == a.g.냸() || market == a.g.낸() || market == a.g.낽())
			{
				// Futures, options and the other two markets listed in this branch share the cent
				// tick without a details request.
				variableTick = 0.01;
				this.PushMessage(new MessageAsset
				{
					Id = n.CurrencyName,
					Name = n.CurrencyName,
					MinimumChange = 0.01
				});
				m.QuotingCurrencyAssetID = n.CurrencyName;
			}
			else if (market == a.g.남())
			{
				// Forex: tick of 0.00001. Both currencies are pushed, and the second assignment
				// leaves CurrencySymbol as the quoting asset.
				variableTick = 1E-05;
				this.PushMessage(new MessageAsset
				{
					Id = n.BaseCurrencySymbol,
					Name = n.BaseCurrencySymbol,
					MinimumChange = 0.01
				});
				m.QuotingCurrencyAssetID = n.BaseCurrencySymbol;
				this.PushMessage(new MessageAsset
				{
					Id = n.CurrencySymbol,
					Name = n.CurrencySymbol,
					MinimumChange = 0.01
				});
				m.QuotingCurrencyAssetID = n.CurrencySymbol;
			}
			else if (market == a.g.낺())
			{
				// Crypto: tick and lot step of 0.00000001, with the same two-currency handling as
				// forex.
				variableTick = 1E-08;
				m.LotStep = 1E-08;
				this.PushMessage(new MessageAsset
				{
					Id = n.BaseCurrencySymbol,
					Name = n.BaseCurrencySymbol,
					MinimumChange = 0.01
				});
				m.QuotingCurrencyAssetID = n.BaseCurrencySymbol;
				this.PushMessage(new MessageAsset
				{
					Id = n.CurrencySymbol,
					Name = n.CurrencySymbol,
					MinimumChange = 0.01
				});
				m.QuotingCurrencyAssetID = n.CurrencySymbol;
			}
			// A single VariableTick entry is built from the chosen tick; a market matching no
			// branch leaves it at 0.0.
			m.VariableTickList = new List<VariableTick>
			{
				new VariableTick(variableTick, 1.0)
			};
			// CIK and composite FIGI are added only when present, in the same group as the
			// identifiers from the ticker details.
			if (!string.IsNullOrEmpty(n.Cik))
			{
				m.SymbolAdditionalInfo.Add(new AdditionalInfoItem
				{
					Id = a.g.냚(),
					NameKey = loc.key(a.g.냇()),
					ToolTipKey = loc.key(a.g.넁()),
					DataType = ComparingType.String,
					Value = n.Cik,
					GroupInfo = a.g.냵()
				});
			}
			if (!string.IsNullOrEmpty(n.CompositeFigi))
			{
				m.SymbolAdditionalInfo.Add(new AdditionalInfoItem
				{
					Id = a.g.넏(),
					NameKey = loc.key(a.g.냧()),
					ToolTipKey = loc.key(a.g.냪()),
					DataType = ComparingType.String,
					Value = n.CompositeFigi,
					GroupInfo = a.g.냵()
				});
			}
		}

		/// <summary>
		/// Makes one REST details request for the symbol id and appends an item for each non-empty
		/// field. Any exception, including a failed request, is logged, and items already added
		/// stay.
		/// </summary>
		private void LoadTickerDetails(MessageSymbol m)
		{
			try
			{
				SymbolsResponseObj details = PolygonRestClient.GetTickerDetails(apiKey, m.Id);
				if (!string.IsNullOrEmpty(details.Lei))
				{
					m.SymbolAdditionalInfo.Add(new AdditionalInfoItem
					{
						Id = a.g.냟(),
						NameKey = loc.key(a.g.넑()),
						ToolTipKey = loc.key(a.g.낵()),
						DataType = ComparingType.String,
						Value = details.Lei,
						GroupInfo = a.g.냵()
					});
				}
				if (!string.IsNullOrEmpty(details.Sic))
				{
					m.SymbolAdditionalInfo.Add(new AdditionalInfoItem
					{
						Id = a.g.났(),
						NameKey = loc.key(a.g.낡()),
						ToolTipKey = loc.key(a.g.낲()),
						DataType = ComparingType.String,
						Value = details.Sic,
						GroupInfo = a.g.냵()
					});
				}
				if (!string.IsNullOrEmpty(details.Bloomberg))
				{
					m.SymbolAdditionalInfo.Add(new AdditionalInfoItem
					{
						Id = a.g.낕(),
						NameKey = loc.key(a.g.낢()),
						ToolTipKey = loc.key(a.g.낶()),
						DataType = ComparingType.String,
						Value = details.Bloomberg,
						GroupInfo = a.g.냵()
					});
				}
				// SortIndex counts only the company fields actually added, so they keep their
				// order without gaps. Example: with no name but a description, the description
				// gets 0 and the next present field gets 1.
				int num = 0;
				if (!string.IsNullOrEmpty(details.Name))
				{
					m.SymbolAdditionalInfo.Add(new AdditionalInfoItem
					{
						Id = a.g.낓(),
						NameKey = loc.key(a.g.낻()),
						ToolTipKey = loc.key(a.g.냐()),
						DataType = ComparingType.String,
						Value = details.Name,
						SortIndex = num++,
						GroupInfo = a.g.낾()
					});
				}
				if (!string.IsNullOrEmpty(details.Description))
				{
					m.SymbolAdditionalInfo.Add(new AdditionalInfoItem
					{
						Id = a.g.냝(),
						NameKey = loc.key(a.g.냜()),
						ToolTipKey = loc.key(a.g.냻()),
						DataType = ComparingType.String,
						Value = details.Description,
						SortIndex = num++,
						GroupInfo = a.g.낾()
					});
				}
				if (!string.IsNullOrEmpty(details.Industry))
				{
					m.SymbolAdditionalInfo.Add(new AdditionalInfoItem
					{
						Id = a.g.냁(),
						NameKey = loc.key(a.g.냁()),
						ToolTipKey = loc.key(a.g.냱()),
						DataType = ComparingType.String,
						Value = details.Industry,
						SortIndex = num++,
						GroupInfo = a.g.낾()
					});
				}
				if (!string.IsNullOrEmpty(details.Sector))
				{
					m.SymbolAdditionalInfo.Add(new AdditionalInfoItem
					{
						Id = a.g.냠(),
						NameKey = loc.key(a.g.냠()),
						ToolTipKey = loc.key(a.g.낔()),
						DataType = ComparingType.String,
						Value = details.Sector,
						SortIndex = num++,
						GroupInfo = a.g.낾()
					});
				}
				if (!string.IsNullOrEmpty(details.Url))
				{
					m.SymbolAdditionalInfo.Add(new AdditionalInfoItem
					{
						Id = a.g.냩(),
						NameKey = loc.key(a.g.냗()),
						ToolTipKey = loc.key(a.g.냿()),
						DataType = ComparingType.String,
						Value = details.Url,
						SortIndex = num++,
						GroupInfo = a.g.낾()
					});
				}
				if (!string.IsNullOrEmpty(details.Phone))
				{
					m.SymbolAdditionalInfo.Add(new AdditionalInfoItem
					{
						Id = a.g.낫(),
						NameKey = loc.key(a.g.넊()),
						ToolTipKey = loc.key(a.g.냃()),
						DataType = ComparingType.String,
						Value = details.Phone,
						SortIndex = num++,
						GroupInfo = a.g.낾()
					});
				}
				if (!string.IsNullOrEmpty(details.Hq_address))
				{
					m.SymbolAdditionalInfo.Add(new AdditionalInfoItem
					{
						Id = a.g.냒(),
						NameKey = loc.key(a.g.넇()),
						DataType = ComparingType.String,
						Value = details.Hq_address,
						SortIndex = num++,
						GroupInfo = a.g.낾()
					});
				}
				if (!string.IsNullOrEmpty(details.Hq_state))
				{
					m.SymbolAdditionalInfo.Add(new AdditionalInfoItem
					{
						Id = a.g.냾(),
						NameKey = loc.key(a.g.낖()),
						DataType = ComparingType.String,
						Value = details.Hq_state,
						SortIndex = num++,
						GroupInfo = a.g.낾()
					});
				}
				if (!string.IsNullOrEmpty(details.Hq_country))
				{
					m.SymbolAdditionalInfo.Add(new AdditionalInfoItem
					{
						Id = a.g.넃(),
						NameKey = loc.key(a.g.냔()),
						DataType = ComparingType.String,
						Value = details.Hq_country,
						SortIndex = num++,
						GroupInfo = a.g.낾()
					});
				}
				if (!string.IsNullOrEmpty(details.Ceo))
				{
					m.SymbolAdditionalInfo.Add(new AdditionalInfoItem
					{
						Id = a.g.냦(),
						NameKey = loc.key(a.g.냳()),
						ToolTipKey = loc.key(a.g.넋()),
						DataType = ComparingType.String,
						Value = details.Ceo,
						SortIndex = num++,
						GroupInfo = a.g.낾()
					});
				}
				// Market cap and employee count are nullable and typed as Money and Number; every
				// other field is a string.
				if (details.Marketcap.HasValue)
				{
					m.SymbolAdditionalInfo.Add(new AdditionalInfoItem
					{
						Id = a.g.냍(),
						NameKey = loc.key(a.g.냉()),
						ToolTipKey = loc.key(a.g.냰()),
						DataType = ComparingType.Money,
						Value = details.Marketcap.Value,
						SortIndex = num++,
						GroupInfo = a.g.낾()
					});
				}
				if (details.Employees.HasValue)
				{
					m.SymbolAdditionalInfo.Add(new AdditionalInfoItem
					{
						Id = a.g.넆(),
						NameKey = loc.key(a.g.넆()),
						ToolTipKey = loc.key(a.g.냨()),
						DataType = ComparingType.Number,
						Value = details.Employees.Value,
						SortIndex = num++,
						GroupInfo = a.g.낾()
					});
				}
			}
			catch (Exception ex)
			{
				TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(ex, null, LoggingLevel.Error);
			}
		}

		/// <summary>
		/// Shared by search results and full symbols. The type comes from the ticker type and
		/// market, and the exchange falls back to the market when no primary exchange is given.
		/// Forex history defaults to bid prices; every other type uses last trades.
		/// </summary>
		private static void FillSymbolInfo(MessageSymbolInfo m, PolygonSymbol n)
		{
			m.Name = n.Ticker;
			m.Description = n.Name;
			m.SymbolType = GetSymbolType(n.Type, n.Market);
			m.ExchangeId = n.PrimaryExchange ?? n.Market;
			if (m.SymbolType == SymbolType.Forex)
			{
				m.HistoryType = HistoryType.Bid;
			}
			else
			{
				m.HistoryType = HistoryType.Last;
			}
		}

		/// <summary>
		/// Needs the symbol in the cache for its market and currencies. An unknown id, or an
		/// aggregation other than tick or time, gives an empty list.
		/// </summary>
		public override IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters)
		{
			if (!symbols.TryGetValue(requestParameters.SymbolId, out var value))
			{
				return new List<IHistoryItem>();
			}
			switch (requestParameters.Aggregation)
			{
			case HistoryAggregationTick _:
			{
				string market = value.Market;
				// Stocks and the Futures market value use the stock trade and quote endpoints.
				// Forex and crypto need their base and quote currencies. Other markets have no
				// tick history.
				if (market == a.g.낚() || market == a.g.냸())
				{
					return LoadStockTicks(requestParameters);
				}
				if (market == a.g.남())
				{
					return LoadForexTicks(requestParameters, value);
				}
				if (market == a.g.낺())
				{
					return LoadCryptoTicks(requestParameters, value);
				}
				return new List<IHistoryItem>();
			}
			case HistoryAggregationTime historyAggregationTime:
			{
				// Bars come from the aggregates endpoint, using the period multiplier, the
				// lower-cased base period name, and the range as Unix milliseconds. new
				// DateTimeOffset(DateTime) treats a DateTime of Unspecified kind as local time.
				PolygonAggregatesResponse aggregatesResponse = PolygonRestClient.GetAggregates(this.apiKey, requestParameters.SymbolId, historyAggregationTime.Period.PeriodMultiplier, historyAggregationTime.Period.BasePeriod.ToString().ToLowerInvariant(), new DateTimeOffset(requestParameters.FromTime).ToUnixTimeMilliseconds().ToString(), new DateTimeOffset(requestParameters.ToTime).ToUnixTimeMilliseconds().ToString());
				if (aggregatesResponse.Results == null)
				{
					return new List<IHistoryItem>();
				}
				return aggregatesResponse.Results.Select((PolygonAggregate m) => new HistoryItemBar
				{
					TicksLeft = DateTimeOffset.FromUnixTimeMilliseconds(m.Time).DateTime.Ticks,
					Open = m.Open,
					Close = m.Close,
					High = m.High,
					Low = m.Low,
					Volume = m.Volume,
					Ticks = m.TicksCount
				}).ToList<IHistoryItem>();
			}
			default:
				return new List<IHistoryItem>();
			}
		}

		/// <summary>
		/// Loads stock trades (Last) or quotes (BidAsk) by paging with a nanosecond cursor and a
		/// date. For trades, it then loads quotes for the same range and sets each trade's
		/// aggressor flag from the latest quote at or before it.
		/// </summary>
		private IList<IHistoryItem> LoadStockTicks(HistoryRequestParameters m)
		{
			List<IHistoryItem> list = new List<IHistoryItem>();
			HistoryAggregationTick historyAggregationTick = m.Aggregation as HistoryAggregationTick;
			if (historyAggregationTick == null)
			{
				return list;
			}
			switch (historyAggregationTick.HistoryType)
			{
			case HistoryType.Last:
			{
				// The cursor is in nanoseconds, milliseconds times 1,000,000: 1,500 ms becomes
				// 1,500,000,000 ns. After each tick it moves to that tick's SIP time plus one, so
				// the next page starts after it.
				long num = new DateTimeOffset(m.FromTime).ToUnixTimeMilliseconds() * 1000000;
				DateTime dateTime = m.FromTime.Date;
				HistoryItemLast historyItemLast = null;
				while (true)
				{
					if (m.CancellationToken.IsCancellationRequested)
					{
						return list;
					}
					List<IHistoryItem> list2 = new List<IHistoryItem>();
					Data.PolygonTradesResponse tradeResponse = PolygonRestClient.GetStockTrades(this.apiKey, m.SymbolId, dateTime.ToString(a.g.냈()), num);
					if (tradeResponse.Ticks == null)
					{
						break;
					}
					foreach (Data.PolygonTradeMessage stockTradeTick in tradeResponse.Ticks)
					{
						if (m.CancellationToken.IsCancellationRequested)
						{
							return list;
						}
						DateTime dateTime2 = Helpers.WebSocketExtensions.FromUnixNanoseconds(stockTradeTick.SIPTime).DateTime;
						num = stockTradeTick.SIPTime + 1;
						// Ticks before FromTime are skipped but still advance the cursor; the
						// first tick after ToTime ends the page.
						if (dateTime2 < m.FromTime)
						{
							continue;
						}
						if (dateTime2 > m.ToTime)
						{
							break;
						}
						// Trades with an excluded condition code are left out of history, just as
						// they are kept out of the live feed.
						if (!HasExcludedCondition(stockTradeTick.Conditions))
						{
							HistoryItemLast historyItemLast2 = new HistoryItemLast
							{
								TicksLeft = dateTime2.Ticks,
								Price = Math.Round(stockTradeTick.Price, 2),
								Volume = stockTradeTick.Size
							};
							// Keeps timestamps strictly increasing: a trade at or before the
							// previous one gets the previous value plus one tick. Example: two
							// trades both at 100 ticks become 100 and 101.
							if (historyItemLast != null && historyItemLast.TicksLeft >= historyItemLast2.TicksLeft)
							{
								historyItemLast2.TicksLeft = historyItemLast.TicksLeft + 1;
							}
							historyItemLast = historyItemLast2;
							list2.Add(historyItemLast2);
						}
					}
					// Paging ends on a page with no kept trades, or one whose last kept trade is
					// past ToTime.
					if (list2.Count == 0)
					{
						break;
					}
					IHistoryItem historyItem = list2.Last();
					if (historyItem.TicksLeft > m.ToTime.Ticks)
					{
						break;
					}
					// A full page of 50,000 ticks continues on the date of its last trade. A
					// shorter page first moves on by one minute, which changes the date only when
					// that trade is within a minute of midnight.
					dateTime = ((tradeResponse.Ticks.Length >= 50000) ? historyItem.TimeLeft : (historyItem.TimeLeft + TimeSpan.FromMinutes(1.0))).Date;
					list.AddRange(list2);
				}
				// Quotes for the same range come from a recursive BidAsk call on a copy of the
				// request, so shifting its window below leaves the caller's request unchanged.
				HistoryRequestParameters historyRequestParameters = new HistoryRequestParameters(m)
				{
					Aggregation = new HistoryAggregationTick(HistoryType.BidAsk)
				};
				IList<IHistoryItem> list3 = LoadStockTicks(historyRequestParameters);
				// Walks the trades from newest to oldest, with a pointer into the quotes that only
				// moves backward. Because both lists are sorted by time, each quote is passed over
				// at most once per loaded window.
				int num2 = list3.Count - 1;
				TimeSpan timeSpan = historyRequestParameters.ToTime - historyRequestParameters.FromTime;
				for (int num3 = list.Count - 1; num3 > 0; num3--)
				{
					if (m.CancellationToken.IsCancellationRequested)
					{
						return list;
					}
					HistoryItemLast historyItemLast3 = list[num3] as HistoryItemLast;
					int num4 = 0;
					HistoryItemTick historyItemBid = null;
					while (num2 >= 0)
					{
						if (m.CancellationToken.IsCancellationRequested)
						{
							return list;
						}
						historyItemBid = list3[num2] as HistoryItemTick;
						if (historyItemBid.TicksLeft <= historyItemLast3.TicksLeft)
						{
							break;
						}
						historyItemBid = null;
						num2--;
						// When the pointer runs out before a quote at or before the trade is
						// found, the quote range is shifted back by its own length and reloaded,
						// at most MaxQuoteRequestAttempts times per trade. Example: a one-hour
						// request retries the preceding hour, then the hour before that.
						if (num2 < 0 && num4 < MaxQuoteRequestAttempts)
						{
							historyRequestParameters.FromTime -= timeSpan;
							historyRequestParameters.ToTime -= timeSpan;
							list3 = LoadStockTicks(historyRequestParameters);
							num2 = list3.Count - 1;
							num4++;
						}
					}
					// A found quote sets the flag from its bid and ask against the trade price;
					// otherwise the trade is logged with the number of attempts used.
					if (historyItemBid != null)
					{
						historyItemLast3.AggressorFlag = AggressorFlagCalculator.CalculateAggressorFlag(historyItemBid.Bid, historyItemBid.Ask, historyItemLast3.Price);
						continue;
					}
					TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(
						$"{a.g.낛()}{historyItemLast3.TimeLeft}{a.g.냫()}{historyItemLast3.TicksLeft}{a.g.넀()}{num4}{a.g.냹()}{MaxQuoteRequestAttempts}", LoggingLevel.Error);
				}
				return list;
			}
			case HistoryType.BidAsk:
			{
				// Same paging, cursor and timestamp rules as the trade branch, applied to quote
				// ticks with bid and ask rounded to two decimals.
				long num5 = new DateTimeOffset(m.FromTime).ToUnixTimeMilliseconds() * 1000000;
				DateTime dateTime3 = m.FromTime.Date;
				HistoryItemTick historyItemTick = null;
				while (true)
				{
					if (m.CancellationToken.IsCancellationRequested)
					{
						return list;
					}
					Data.PolygonQuotesResponse quoteResponse = PolygonRestClient.GetStockQuotes(this.apiKey, m.SymbolId, dateTime3.ToString(a.g.냈()), num5);
					// A page with no tick array returns what was loaded so far.
					if (quoteResponse.Ticks == null)
					{
						return list;
					}
					List<IHistoryItem> list4 = new List<IHistoryItem>();
					foreach (Data.PolygonQuoteMessage stockQuoteTick in quoteResponse.Ticks)
					{
						if (m.CancellationToken.IsCancellationRequested)
						{
							return list;
						}
						DateTime dateTime4 = Helpers.WebSocketExtensions.FromUnixNanoseconds(stockQuoteTick.SIPTime).DateTime;
						num5 = stockQuoteTick.SIPTime + 1;
						if (dateTime4 < m.FromTime)
						{
							continue;
						}
						if (dateTime4 > m.ToTime)
						{
							break;
						}
						HistoryItemTick historyItemTick2 = new HistoryItemTick
						{
							TicksLeft = dateTime4.Ticks,
							Ask = Math.Round(stockQuoteTick.AskPrice, 2),
							Bid = Math.Round(stockQuoteTick.BidPrice, 2),
							AskSize = stockQuoteTick.AskSize,
							BidSize = stockQuoteTick.BidSize
						};
						if (historyItemTick != null && historyItemTick.TicksLeft >= historyItemTick2.TicksLeft)
						{
							historyItemTick2.TicksLeft = historyItemTick.TicksLeft + 1;
						}
						historyItemTick = historyItemTick2;
						list4.Add(historyItemTick2);
					}
					if (list4.Count == 0)
					{
						break;
					}
					IHistoryItem historyItem = list4.Last();
					if (historyItem.TicksLeft > m.ToTime.Ticks)
					{
						break;
					}
					dateTime3 = ((quoteResponse.Ticks.Length >= 50000) ? historyItem.TimeLeft : (historyItem.TimeLeft + TimeSpan.FromMinutes(1.0))).Date;
					list.AddRange(list4);
				}
				break;
			}
			}
			return list;
		}

		/// <summary>
		/// Serves only BidAsk history. The cursor is in milliseconds and, after each page, becomes
		/// the last tick's time.
		/// </summary>
		private IList<IHistoryItem> LoadForexTicks(HistoryRequestParameters m, PolygonSymbol n)
		{
			List<IHistoryItem> list = new List<IHistoryItem>();
			HistoryAggregationTick historyAggregationTick = m.Aggregation as HistoryAggregationTick;
			if (historyAggregationTick == null)
			{
				return list;
			}
			if (historyAggregationTick.HistoryType == HistoryType.BidAsk)
			{
				long num = new DateTimeOffset(m.FromTime).ToUnixTimeMilliseconds();
				DateTime dateTime = m.FromTime.Date;
				HistoryItemTick historyItemTick = null;
				while (true)
				{
					if (m.CancellationToken.IsCancellationRequested)
					{
						return list;
					}
					PolygonForexTicksResponse forexQuoteResponse = PolygonRestClient.GetForexTicks(this.apiKey, n.BaseCurrencySymbol, n.CurrencySymbol, dateTime.ToString(a.g.냈()), num);
					if (forexQuoteResponse.Ticks == null)
					{
						return list;
					}
					foreach (PolygonForexQuote forexQuote in forexQuoteResponse.Ticks)
					{
						HistoryItemTick historyItemTick2 = new HistoryItemTick
						{
							TicksLeft = DateTimeOffset.FromUnixTimeMilliseconds(forexQuote.Time).DateTime.Ticks,
							Ask = forexQuote.AskPrice,
							Bid = forexQuote.BidPrice
						};
						if (historyItemTick != null && historyItemTick.TicksLeft >= historyItemTick2.TicksLeft)
						{
							historyItemTick2.TicksLeft = historyItemTick.TicksLeft + 1;
						}
						historyItemTick = historyItemTick2;
						list.Add(historyItemTick2);
					}
					// A page of fewer than 50 ticks is taken as the last one. Otherwise paging
					// continues unless the last tick is past ToTime, and a full page of 10,000
					// stays on the same date.
					if (forexQuoteResponse.Ticks.Length < 50)
					{
						break;
					}
					IHistoryItem historyItem = list.Last();
					if (historyItem.TicksLeft > m.ToTime.Ticks)
					{
						break;
					}
					dateTime = ((forexQuoteResponse.Ticks.Length >= 10000) ? historyItem.TimeLeft : (historyItem.TimeLeft + TimeSpan.FromMinutes(1.0))).Date;
					num = forexQuoteResponse.Ticks.Last().Time;
				}
			}
			return list;
		}

		/// <summary>
		/// Serves only Last history, paged like forex. Each trade's aggressor flag is read from its
		/// first condition code by GetAggressorFlag.
		/// </summary>
		private IList<IHistoryItem> LoadCryptoTicks(HistoryRequestParameters m, PolygonSymbol n)
		{
			List<IHistoryItem> list = new List<IHistoryItem>();
			HistoryAggregationTick historyAggregationTick = m.Aggregation as HistoryAggregationTick;
			if (historyAggregationTick == null)
			{
				return list;
			}
			if (historyAggregationTick.HistoryType == HistoryType.Last)
			{
				long num = new DateTimeOffset(m.FromTime).ToUnixTimeMilliseconds();
				DateTime dateTime = m.FromTime.Date;
				HistoryItemLast historyItemLast = null;
				while (true)
				{
					if (m.CancellationToken.IsCancellationRequested)
					{
						return list;
					}
					Data.PolygonCryptoTicks cryptoTradeResponse = PolygonRestClient.GetCryptoTrades(this.apiKey, n.BaseCurrencySymbol, n.CurrencySymbol, dateTime.ToString(a.g.냈()), num);
					if (cryptoTradeResponse.Ticks == null)
					{
						return list;
					}
					foreach (PolygonTradeTick polygonTradeTick in cryptoTradeResponse.Ticks)
					{
						// Prices are rounded to two decimals, and timestamps are made strictly
						// increasing by the same plus-one-tick rule as the stock loader.
						HistoryItemLast historyItemLast2 = new HistoryItemLast
						{
							TicksLeft = DateTimeOffset.FromUnixTimeMilliseconds(polygonTradeTick.Time).DateTime.Ticks,
							Price = Math.Round(polygonTradeTick.Price, 2),
							Volume = polygonTradeTick.Size,
							AggressorFlag = GetAggressorFlag(polygonTradeTick.Condition)
						};
						if (historyItemLast != null && historyItemLast.TicksLeft >= historyItemLast2.TicksLeft)
						{
							historyItemLast2.TicksLeft = historyItemLast.TicksLeft + 1;
						}
						historyItemLast = historyItemLast2;
						list.Add(historyItemLast2);
					}
					if (cryptoTradeResponse.Ticks.Length < 50)
					{
						break;
					}
					IHistoryItem historyItem = list.Last();
					if (historyItem.TicksLeft > m.ToTime.Ticks)
					{
						break;
					}
					dateTime = ((cryptoTradeResponse.Ticks.Length >= 10000) ? historyItem.TimeLeft : (historyItem.TimeLeft + TimeSpan.FromMinutes(1.0))).Date;
					num = cryptoTradeResponse.Ticks.Last().Time;
				}
			}
			return list;
		}

		/// <summary>
		/// Unknown ids are ignored. Stocks subscribe by symbol id with a prefix per subscribe type;
		/// forex supports only quotes; crypto supports quotes, trades and Level2.
		/// </summary>
		public override void SubscribeSymbol(SubscribeQuotesParameters parameters)
		{
			if (!symbols.TryGetValue(parameters.SymbolId, out var value))
			{
				return;
			}
			HistoryType historyType = HistoryType.Bid;
			string market = value.Market;
			if (market == a.g.낚())
			{
				historyType = HistoryType.Last;
				switch (parameters.SubscribeType)
				{
				case SubscribeQuoteType.Quote:
				{
					WebSocket webSocket = stocksSocket;
					if (webSocket != null)
					{
						Helpers.WebSocketExtensions.SendMessage(webSocket, new PolygonSubscribeRequest
						{
							Params = a.g.넉() + parameters.SymbolId
						});
					}
					break;
				}
				case SubscribeQuoteType.Trade:
				{
					WebSocket webSocket = stocksSocket;
					if (webSocket != null)
					{
						Helpers.WebSocketExtensions.SendMessage(webSocket, new PolygonSubscribeRequest
						{
							Params = a.g.낥() + parameters.SymbolId
						});
					}
					break;
				}
				}
			}
			else if (market == a.g.남())
			{
				historyType = HistoryType.Bid;
				if (parameters.SubscribeType == SubscribeQuoteType.Quote)
				{
					try
					{
						// Seeds a forex quote subscription with the last REST quote, pushed as a
						// day bar. A failure is logged, and the socket subscription still goes
						// ahead.
						Data.CryptoQuoteLast lastQuoteResponse = PolygonRestClient.GetLastForexQuote(this.apiKey, value.BaseCurrencySymbol, value.CurrencySymbol);
						this.PushMessage(new DayBar(parameters.SymbolId, DateTimeOffset.FromUnixTimeMilliseconds(lastQuoteResponse.LastQuote.TimeStamp).DateTime)
						{
							Bid = lastQuoteResponse.LastQuote.BidPrice,
							Ask = lastQuoteResponse.LastQuote.AskPrice
						});
					}
					catch (Exception ex)
					{
						TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(ex, null, LoggingLevel.Error);
					}
					// The pair key is registered before the subscribe request is sent, so the
					// first message can already be routed through pairToSymbolId. Crypto builds
					// its key with a different separator from forex.
					string pair = string.Concat(value.BaseCurrencySymbol, a.g.냹(), value.CurrencySymbol);
					this.pairToSymbolId[pair] = parameters.SymbolId;
					WebSocket webSocket = forexSocket;
					if (webSocket != null)
					{
						Helpers.WebSocketExtensions.SendMessage(webSocket, new PolygonSubscribeRequest
						{
							Params = a.g.낼() + pair
						});
					}
				}
			}
			else if (market == a.g.낺())
			{
				historyType = HistoryType.Last;
				string pair2 = string.Concat(value.BaseCurrencySymbol, a.g.냥(), value.CurrencySymbol);
				this.pairToSymbolId[pair2] = parameters.SymbolId;
				switch (parameters.SubscribeType)
				{
				case SubscribeQuoteType.Quote:
				{
					WebSocket webSocket = cryptoSocket;
					if (webSocket != null)
					{
						Helpers.WebSocketExtensions.SendMessage(webSocket, new PolygonSubscribeRequest
						{
							Params = a.g.냽() + pair2
						});
					}
					break;
				}
				case SubscribeQuoteType.Trade:
				{
					WebSocket webSocket = cryptoSocket;
					if (webSocket != null)
					{
						Helpers.WebSocketExtensions.SendMessage(webSocket, new PolygonSubscribeRequest
						{
							Params = a.g.낝() + pair2
						});
					}
					break;
				}
				case SubscribeQuoteType.Level2:
				{
					WebSocket webSocket = cryptoSocket;
					if (webSocket != null)
					{
						Helpers.WebSocketExtensions.SendMessage(webSocket, new PolygonSubscribeRequest
						{
							Params = a.g.낹() + pair2
						});
					}
					break;
				}
				}
			}
			// Every known symbol is registered with the day-bar manager, whatever the subscribe
			// type: Last for stocks and crypto, Bid otherwise. This needs OnConnected to have run.
			dayBarProcessor.Subscribe(parameters.SymbolId, historyType);
		}

		/// <summary>
		/// Picks the socket and request prefix per market and subscribe type as SubscribeSymbol
		/// does. It leaves the pair map and the day-bar manager untouched, and unknown ids are
		/// ignored.
		/// </summary>
		public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
		{
			if (!symbols.TryGetValue(parameters.SymbolId, out var value))
			{
				return;
			}
			string market = value.Market;
			if (market == a.g.낚())
			{
				switch (parameters.SubscribeType)
				{
				case SubscribeQuoteType.Quote:
				{
					WebSocket webSocket = stocksSocket;
					if (webSocket != null)
					{
						Helpers.WebSocketExtensions.SendMessage(webSocket, new PolygonUnsubscribeRequest
						{
							Params = a.g.넉() + parameters.SymbolId
						});
					}
					return;
				}
				case SubscribeQuoteType.Trade:
				{
					WebSocket webSocket = stocksSocket;
					if (webSocket != null)
					{
						Helpers.WebSocketExtensions.SendMessage(webSocket, new PolygonUnsubscribeRequest
						{
							Params = a.g.낥() + parameters.SymbolId
						});
					}
					return;
				}
				}
			}
			else if (market == a.g.남())
			{
				if (parameters.SubscribeType == SubscribeQuoteType.Quote)
				{
					WebSocket webSocket = forexSocket;
					if (webSocket != null)
					{
						Helpers.WebSocketExtensions.SendMessage(webSocket, new PolygonUnsubscribeRequest
						{
							Params = a.g.낼() + parameters.SymbolId
						});
					}
				}
			}
			else if (market == a.g.낺())
			{
				switch (parameters.SubscribeType)
				{
				case SubscribeQuoteType.Quote:
				{
					WebSocket webSocket = cryptoSocket;
					if (webSocket != null)
					{
						Helpers.WebSocketExtensions.SendMessage(webSocket, new PolygonUnsubscribeRequest
						{
							Params = a.g.냽() + parameters.SymbolId
						});
					}
					break;
				}
				case SubscribeQuoteType.Trade:
				{
					WebSocket webSocket = cryptoSocket;
					if (webSocket != null)
					{
						Helpers.WebSocketExtensions.SendMessage(webSocket, new PolygonUnsubscribeRequest
						{
							Params = a.g.낝() + parameters.SymbolId
						});
					}
					break;
				}
				case SubscribeQuoteType.Level2:
				{
					WebSocket webSocket = cryptoSocket;
					if (webSocket != null)
					{
						Helpers.WebSocketExtensions.SendMessage(webSocket, new PolygonUnsubscribeRequest
						{
							Params = a.g.낹() + parameters.SymbolId
						});
					}
					break;
				}
				}
			}
		}

		/// <summary>
		/// No provider-specific news settings are offered.
		/// </summary>
		public override IEnumerable<SettingItem> GetNewsProviderSettings(CancellationToken cancellationToken)
		{
			return new List<SettingItem>();
		}

		/// <summary>
		/// Fetches news between From and To in pages of up to 1000 and follows NextUrl until it is
		/// empty. Each item in range is cached for GetNewsArticleContent.
		/// </summary>
		public override IEnumerable<MessageNewsHeadline> GetNews(GetNewsRequestParameters requestParameters)
		{
			List<MessageNewsHeadline> list = new List<MessageNewsHeadline>();
			NewsResponse newsResponse = PolygonRestClient.GetNews(this.apiKey, requestParameters.From, requestParameters.To, string.Empty, 1000);
			ProcessNews(newsResponse, list, requestParameters);
			while (!string.IsNullOrEmpty(newsResponse.NextUrl))
			{
				newsResponse = PolygonRestClient.GetFromUri<NewsResponse>(newsResponse.NextUrl, this.apiKey);
				ProcessNews(newsResponse, list, requestParameters);
			}
			return list;
		}

		/// <summary>
		/// Returns the cached description for an article seen by GetNews; other articles fall
		/// through to the base implementation.
		/// </summary>
		public override string GetNewsArticleContent(GetNewsArticleContentRequestParameters requestParameters)
		{
			if (newsById.TryGetValue(requestParameters.ArticleId, out var value))
			{
				return value.description;
			}
			return base.GetNewsArticleContent(requestParameters);
		}

		public override void SubscribeNewsUpdates(SubscribeNewsRequestParameters parameters)
		{
			newsUpdater.SubscribeNewsUpdates(parameters);
		}

		public override void UnsubscribeNewsUpdates(SubscribeNewsRequestParameters parameters)
		{
			newsUpdater.UnsubscribeNewsUpdates(parameters);
		}

		/// <summary>
		/// Keeps items published within From to To inclusive. A repeated id overwrites the cached
		/// item but is still added to the list again.
		/// </summary>
		private void ProcessNews(NewsResponse m, List<MessageNewsHeadline> n, GetNewsRequestParameters o)
		{
			if (m.Results == null)
			{
				return;
			}
			foreach (NewsResponseObj result in m.Results)
			{
				if (!(result.published_utc < o.From) && !(result.published_utc > o.To))
				{
					newsById[result.id] = result;
					n.Add(new MessageNewsHeadline
					{
						Id = result.id,
						Title = result.title,
						CreationDate = result.published_utc,
						SourceLink = result.article_url,
						SymbolsIds = result.tickers
					});
				}
			}
		}

		/// <summary>
		/// Shared by all three sockets, so it may run on several threads. Each frame is a JSON
		/// array deserialized into typed messages by PolygonMessageConverter and handled in order.
		/// An exception is logged and drops the rest of that frame.
		/// </summary>
		private void OnMessageReceived(object m, MessageReceivedEventArgs n)
		{
			if (string.IsNullOrEmpty(n.Message))
			{
				return;
			}
			try
			{
				string value = n.Message;
				JsonSerializerSettings settings = new JsonSerializerSettings
				{
					Converters = 
					{
						new PolygonMessageConverter()
					}
				};
				PolygonMessage[] array = JsonConvert.DeserializeObject<PolygonMessage[]>(value, settings);
				for (int i = 0; i < array.Length; i++)
				{
					ProcessMessage(array[i]);
				}
			}
			catch (Exception ex)
			{
				TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(ex, null, LoggingLevel.Error);
			}
		}

		/// <summary>
		/// Socket errors are only logged; Ping later reports a socket that is no longer Open as
		/// Disconnected.
		/// </summary>
		private void OnStocksSocketError(object m, ErrorEventArgs n)
		{
			TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(a.g.내() + n.Exception.Message, LoggingLevel.Error);
		}

		private void OnForexSocketError(object m, ErrorEventArgs n)
		{
			TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(a.g.낯() + n.Exception.Message, LoggingLevel.Error);
		}

		private void OnCryptoSocketError(object m, ErrorEventArgs n)
		{
			TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(a.g.낪() + n.Exception.Message, LoggingLevel.Error);
		}

		/// <summary>
		/// Derives the platform type from the market and, for stocks and the Futures market value,
		/// from the upper-cased ticker type. The stock branch yields Equities or Indexes, the other
		/// yields ETF, Bonds or Futures, and anything unmatched is Unknown.
		/// </summary>
		private static SymbolType GetSymbolType(string m, string n)
		{
			if (n == a.g.남())
			{
				return SymbolType.Forex;
			}
			if (n == a.g.낺())
			{
				return SymbolType.Crypto;
			}
			if (n == a.g.낚())
			{
				string type = m?.ToUpperInvariant();
				if (type == a.g.낱())
				{
					return SymbolType.Equities;
				}
				if (type == a.g.냓() || type == a.g.냷())
				{
					return SymbolType.Indexes;
				}
				return SymbolType.Unknown;
			}
			if (n == a.g.냸())
			{
				string type = m?.ToUpperInvariant();
				if (type == a.g.냌())
				{
					return SymbolType.ETF;
				}
				if (type == a.g.냛())
				{
					return SymbolType.Bonds;
				}
				if (type == a.g.냊() || type == a.g.낧() || type == a.g.넂() || type == a.g.냏() || type == a.g.냲() || type == a.g.널() || type == a.g.냢())
				{
					return SymbolType.Futures;
				}
				return SymbolType.Unknown;
			}
			if (n == a.g.낽())
			{
				return SymbolType.Options;
			}
			return SymbolType.Unknown;
		}

		/// <summary>
		/// Type filter for the ticker search. Only Equities, ETF and Bonds have one, using the same
		/// values GetSymbolType checks, so search and classification agree.
		/// </summary>
		private static string GetTickerType(SymbolType m)
		{
			string result;
			switch (m)
			{
			case SymbolType.Equities:
				result = a.g.낱();
				break;
			case SymbolType.ETF:
				result = a.g.냌();
				break;
			case SymbolType.Bonds:
				result = a.g.냛();
				break;
			default:
				result = string.Empty;
				break;
			}
			return result;
		}

		/// <summary>
		/// Market filter for the ticker search; FillSymbol, LoadHistory and the subscribe methods
		/// branch on the same values. ETF and Bonds get no market, so only their ticker type
		/// narrows the search.
		/// </summary>
		private static string GetMarket(SymbolType m)
		{
			string result;
			switch (m)
			{
			case SymbolType.Equities:
				result = a.g.낚();
				break;
			case SymbolType.Futures:
				result = a.g.냸();
				break;
			case SymbolType.Crypto:
				result = a.g.낺();
				break;
			case SymbolType.Forex:
				result = a.g.남();
				break;
			case SymbolType.Options:
				result = a.g.낽();
				break;
			default:
				result = string.Empty;
				break;
			}
			return result;
		}

		private void ProcessMessage(PolygonMessage m)
		{
			if (m is PolygonStatusMessage statusMessage)
			{
				string text = statusMessage.Status;
				// Three statuses mark an error, one marks a socket connection, and two mark
				// authentication. Connect waits on connectionError and these counters; every
				// status is also logged.
				if (text == a.g.냙() || text == a.g.넅() || text == a.g.냑())
				{
					connectionError = statusMessage.Message;
				}
				else if (text == a.g.나())
				{
					connectedCount++;
				}
				else if (text == a.g.넍() || text == a.g.냅())
				{
					authenticatedCount++;
				}
				TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(
					$"{statusMessage.Event}{a.g.낞()}{statusMessage.Status}{a.g.낞()}{statusMessage.Message}", LoggingLevel.System);
				return;
			}
			if (m is PolygonStockTrade stockTrade)
			{
				// Stock prices are rounded to two decimals, and the socket timestamp is read as
				// Unix milliseconds. The flag uses the bid and ask collected from earlier quotes.
				Last message = new Last(stockTrade.Symbol, Math.Round(stockTrade.Price, 2), stockTrade.Size, DateTimeOffset.FromUnixTimeMilliseconds(stockTrade.TradeTimestamp).DateTime);
				message.AggressorFlag = AggressorFlagCalculatorExtensions.CalculateAggressorFlag(aggressorFlagCalculator, message);
				// Trades with an excluded condition are not pushed, but they still update the day
				// bar.
				if (!HasExcludedCondition(stockTrade.TradeConditions))
				{
					this.PushMessage(message);
				}
				DayBar message2 = dayBarProcessor.ProcessLast(message);
				if (message2 != null)
				{
					this.PushMessage(message2);
				}
				return;
			}
			if (m is PolygonStockQuote stockQuote)
			{
				Quote quote = new Quote(stockQuote.Symbol, Math.Round(stockQuote.BidPrice, 2), stockQuote.BidSize, Math.Round(stockQuote.AskPrice, 2), stockQuote.AskSize, DateTimeOffset.FromUnixTimeMilliseconds(stockQuote.TradeTimestamp).DateTime);
				try
				{
					// Quotes are collected before being pushed, so later trades see the latest bid
					// and ask. A collection failure is logged, and the quote still goes out.
					AggressorFlagCalculatorExtensions.CollectBidAsk(aggressorFlagCalculator, quote);
				}
				catch (Exception ex)
				{
					TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(ex.Message, LoggingLevel.System);
				}
				this.PushMessage(quote);
				DayBar message3 = dayBarProcessor.ProcessQuote(quote);
				if (message3 != null)
				{
					this.PushMessage(message3);
				}
				return;
			}
			if (m is PolygonCurrencyQuote forexQuote)
			{
				if (!pairToSymbolId.TryGetValue(forexQuote.CurrencyPair, out var value))
				{
					return;
				}
				// Forex quotes carry no sizes, so both sizes are NaN.
				Quote quote2 = new Quote(value, forexQuote.BidPrice, double.NaN, forexQuote.AskPrice, double.NaN, DateTimeOffset.FromUnixTimeMilliseconds(forexQuote.TradeTimestamp).DateTime);
				this.PushMessage(quote2);
				DayBar message4 = dayBarProcessor.ProcessQuote(quote2);
				if (message4 != null)
				{
					this.PushMessage(message4);
				}
				return;
			}
			if (m is PolygonPairQuote cryptoQuote)
			{
				if (!pairToSymbolId.TryGetValue(cryptoQuote.Pair, out var value2))
				{
					return;
				}
				Quote quote3 = new Quote(value2, cryptoQuote.BidPrice, cryptoQuote.BidSize, cryptoQuote.AskPrice, cryptoQuote.AskSize, DateTimeOffset.FromUnixTimeMilliseconds(cryptoQuote.TradeTimestamp).DateTime);
				this.PushMessage(quote3);
				DayBar message5 = dayBarProcessor.ProcessQuote(quote3);
				if (message5 != null)
				{
					this.PushMessage(message5);
				}
				return;
			}
			if (m is PolygonPairTrade cryptoTrade)
			{
				if (!pairToSymbolId.TryGetValue(cryptoTrade.Pair, out var value3))
				{
					return;
				}
				Last message6 = new Last(value3, cryptoTrade.Price, cryptoTrade.Size, DateTimeOffset.FromUnixTimeMilliseconds(cryptoTrade.TradeTimestamp).DateTime)
				{
					AggressorFlag = GetAggressorFlag(cryptoTrade.Condition)
				};
				this.PushMessage(message6);
				DayBar message7 = dayBarProcessor.ProcessLast(message6);
				if (message7 != null)
				{
					this.PushMessage(message7);
				}
				return;
			}
			if (m is PolygonPairBook cryptoBook)
			{
				if (!pairToSymbolId.TryGetValue(cryptoBook.Pair, out var value4))
				{
					return;
				}
				DateTime time = DateTimeOffset.FromUnixTimeMilliseconds(cryptoBook.TradeTimestamp).DateTime;
				DOMQuote dOMQuote = new DOMQuote(value4, time);
				// Each book row holds the price at index 0 and the size at index 1, and the row's
				// position in its array becomes the level id.
				for (int j = 0; j < cryptoBook.Asks.Length; j++)
				{
					dOMQuote.Asks.Add(new Level2Quote(QuotePriceType.Ask, value4, j.ToString(), cryptoBook.Asks[j][0], cryptoBook.Asks[j][1], time));
				}
				for (int k = 0; k < cryptoBook.Bids.Length; k++)
				{
					dOMQuote.Bids.Add(new Level2Quote(QuotePriceType.Bid, value4, k.ToString(), cryptoBook.Bids[k][0], cryptoBook.Bids[k][1], time));
				}
				this.PushMessage(dOMQuote);
			}
		}

		/// <summary>
		/// Returns true when the condition list holds 38, 15 or 16; null means no condition is
		/// excluded. Used for both live and historical stock trades.
		/// </summary>
		private static bool HasExcludedCondition(int[] m)
		{
			if (m != null)
			{
				if (m.Contains(38))
				{
					return true;
				}
				if (m.Contains(15))
				{
					return true;
				}
				if (m.Contains(16))
				{
					return true;
				}
			}
			return false;
		}

		/// <summary>
		/// Reads only the first condition: 1 gives Sell, 2 gives Buy, and null, an empty list or
		/// any other value gives NotSet.
		/// </summary>
		private static AggressorFlag GetAggressorFlag(int[] m)
		{
			switch (m?.FirstOrDefault() ?? 0)
			{
			case 1:
				return AggressorFlag.Sell;
			case 2:
				return AggressorFlag.Buy;
			default:
				return AggressorFlag.NotSet;
			}
		}
	}
}
