/*
 * Keeps one public websocket for each enabled market (spot, USDT-settled futures, BTC-settled
 * futures) and a REST client for the same exchange, and turns both into typed events and arrays.
 * The constructor creates the sockets from settings. Connect opens them and then loads currency
 * pairs and contracts into the two instrument providers. Subscribe and Unsubscribe keep one record
 * per instrument id in the subscriptions dictionary. Incoming messages are routed by socket type
 * and channel, and events are raised only for instruments found there. Futures tickers are also
 * polled through tickersUpdater. History requests page through REST with LoadTimeRange.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Reflection;
using System.Text;
using System.Threading;
using TradingPlatform.BusinessLayer;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using WebSocket4Net;
using GateIOVendor.API;
using GateIOVendor.API.Websocket;
using GateIOVendor.Models;

namespace GateIOVendor.Client
{
	internal class GateIOMarketClient
	{
		internal GateIOInstrumentsProvider<GateIOCurrencyPair> SymbolsProvider
		{
			get
			{
				return this.symbolsProvider;
			}
		}

		internal GateIOInstrumentsProvider<GateIOContract> ContractsProvider
		{
			get
			{
				return this.contractsProvider;
			}
		}

		internal virtual bool IsConnected
		{
			get
			{
				// False when no socket was created; otherwise every created socket must be open,
				// so one closed market makes the whole client report disconnected.
				return this.websockets != null && this.websockets.Count != 0 && this.websockets.Values.All(websocket => websocket.State == WebSocketState.Open);
			}
		}

		internal virtual TimeSpan RTT
		{
			get
			{
				// Averages the sockets' round-trip times by ticks, so sockets at 20 ms and 40 ms
				// give 30 ms; with no sockets the result is zero.
				IEnumerable<TimeSpan> s = this.websockets.Values.Select(websocket => websocket.RoundTripTime);
				return s.Any<TimeSpan>() ? TimeSpan.FromTicks((long)s.Average<TimeSpan>(time => time.Ticks)) : TimeSpan.Zero;
			}
		}

		public string LastErrorMessage { get; protected set; }

		public event GateIOTradeHandler NewTrade;

		public event GateIOBookTickerHandler NewBookTicker;

		public event GateIOTickerHandler TickerUpdated;

		public event GateIOOrderBookHandler NewOrderBook;

		public event Action<string> ErrorOccurred;

		/// <summary>
		/// The Create methods called below also set the use flags that Connect and LoadContracts
		/// read, so a market counts as enabled only if its socket was created here.
		/// </summary>
		public GateIOMarketClient(GateIOApiContext s)
		{
			this.context = s;
			this.httpClient = new HttpClient();
			this.serializer = new JsonSerializer();
			this.websockets = new ConcurrentDictionary<string, GateIOWebsocket>();
			this.symbolsProvider = new GateIOInstrumentsProvider<GateIOCurrencyPair>();
			this.contractsProvider = new GateIOInstrumentsProvider<GateIOContract>();
			this.subscriptions = new Dictionary<string, GateIOSubscriptionItem>();
			this.subscriptionsLocker = new object();
			this.tickersUpdater = new GateIOContractTickersUpdater(new Func<CancellationToken, GateIOContract[]>(this.LoadContracts), new Action<GateIOContractTicker>(this.OnContractTickerUpdated));
			if (this.context.Settings.UseSpot)
			{
				this.CreateSpotWebsocket();
			}
			if (this.context.Settings.UseUSDTFutures)
			{
				this.CreateUsdtFuturesWebsocket();
			}
			if (this.context.Settings.UseBTCFutures)
			{
				this.CreateBtcFuturesWebsocket();
			}
		}

		/// <summary>
		/// Opens the sockets in dictionary order and stops at the first failure, returning false
		/// with that socket's message in ai. Only when all open does it load instrument lists, and
		/// any REST error message makes it return false. With no sockets it returns false with a
		/// null message. Disconnect empties the dictionary, so a later Connect returns false unless
		/// the Create methods run again.
		/// </summary>
		internal virtual bool Connect(CancellationToken s, out string ai)
		{
			bool flag = false;
			ai = null;
			if (this.websockets.Count == 0)
			{
				ai = null;
				return false;
			}
			foreach (GateIOWebsocket websocket in this.websockets.Values)
			{
				flag = websocket.Connect(s, out ai);
				if (!flag)
				{
					break;
				}
			}
			if (flag)
			{
				if (this.useSpot)
				{
					this.UpdateCurrencyPairs(s, out ai);
					if (!string.IsNullOrEmpty(ai))
					{
						return false;
					}
				}
				if (this.useUsdtFutures)
				{
					this.UpdateContracts(s, out ai, new string[]
					{
						UsdtRoot
					});
					if (!string.IsNullOrEmpty(ai))
					{
						return false;
					}
				}
				if (this.useBtcFutures)
				{
					this.UpdateContracts(s, out ai, new string[]
					{
						BtcRoot
					});
					if (!string.IsNullOrEmpty(ai))
					{
						return false;
					}
				}
			}
			return flag;
		}

		internal virtual void Disconnect()
		{
			// The message handler is detached before each socket is disconnected, so frames that
			// arrive during shutdown no longer reach the processing methods; subscriptions and the
			// ticker poller are cleared first.
			this.subscriptions.Clear();
			this.tickersUpdater.Stop();
			foreach (GateIOWebsocket websocket in this.websockets.Values)
			{
				websocket.NewMessage -= new Action<JObject, GateIOWebsocketType>(this.OnWebsocketMessage);
				websocket.Disconnect();
			}
			this.websockets.Clear();
		}

		public void SubscribeLast(GateIOInstrument s)
		{
			this.Subscribe(s, GateIOSubscriptionType.Last);
		}

		public void UnsubscribeLast(GateIOInstrument s)
		{
			this.Unsubscribe(s, GateIOSubscriptionType.Last);
		}

		public void SubscribeQuote(GateIOInstrument s)
		{
			this.Subscribe(s, GateIOSubscriptionType.Quote);
		}

		public void UnsubscribeQuote(GateIOInstrument s)
		{
			this.Unsubscribe(s, GateIOSubscriptionType.Quote);
		}

		public void SubscribeLevel2(GateIOInstrument s)
		{
			this.Subscribe(s, GateIOSubscriptionType.Level2);
		}

		public void UnsubscribeLevel2(GateIOInstrument s)
		{
			this.Unsubscribe(s, GateIOSubscriptionType.Level2);
		}

		public void SubscribeMark(GateIOInstrument s)
		{
			this.Subscribe(s, GateIOSubscriptionType.Mark);
		}

		public void UnsubscribeMark(GateIOInstrument s)
		{
			this.Unsubscribe(s, GateIOSubscriptionType.Mark);
		}

		/// <summary>
		/// The target socket is chosen from the instrument type, and for futures from the contract
		/// root; any non-spot instrument is cast to GateIOContract. Nothing happens if that
		/// market's socket was not created. Level2 subscribes only the order book. Every other type
		/// first ensures one shared Ticker channel per instrument, so Last, Quote and Mark reuse
		/// it. Mark has no channel in TryGetChannel, so subscribing Mark only records it and sets
		/// up the ticker.
		/// </summary>
		private void Subscribe(GateIOInstrument s, GateIOSubscriptionType ai)
		{
			string item;
			if (s.InstrumentType == GateIOInstrumentType.Spot)
			{
				item = "spot";
			}
			else if (((GateIOContract)s).Root == UsdtRoot)
			{
				item = "futuresUSDT";
			}
			else
			{
				item = "futuresBTC";
			}
			GateIOWebsocket websocket;
			if (!this.websockets.TryGetValue(item, out websocket))
			{
				return;
			}
			GateIOSubscriptionItem subscriptionItem;
			if (!this.subscriptions.TryGetValue(s.GateIOInstrumentId, out subscriptionItem))
			{
				// Records are keyed by GateIOInstrumentId, while the message handlers look up by
				// the InstrumentId parsed from payloads, so both ids must use the same format.
				this.subscriptions[s.GateIOInstrumentId] = (subscriptionItem = new GateIOSubscriptionItem(s));
			}
			if (ai == GateIOSubscriptionType.Level2)
			{
				subscriptionItem.AddSubscription(GateIOSubscriptionType.Level2);
				string text;
				if (this.TryGetChannel(s, ai, out text))
				{
					websocket.SubscribeOrderBook(subscriptionItem.Instrument.Name, text);
				}
				return;
			}
			if (!subscriptionItem.HasSubscription(GateIOSubscriptionType.Ticker))
			{
				subscriptionItem.AddSubscription(GateIOSubscriptionType.Ticker);
				string text2;
				if (this.TryGetChannel(s, GateIOSubscriptionType.Ticker, out text2))
				{
					websocket.Subscribe(subscriptionItem.Instrument.Name, text2);
					if (s.InstrumentType == GateIOInstrumentType.Futures)
					{
						// A futures ticker is handed to the poller and raised at once with its
						// current snapshot, so listeners get a value before the first stream
						// update.
						this.tickersUpdater.Add((GateIOContractTicker)subscriptionItem.Ticker);
						this.TickerUpdated?.Invoke(s, subscriptionItem.Ticker);
					}
				}
			}
			if (!subscriptionItem.HasSubscription(ai))
			{
				subscriptionItem.AddSubscription(ai);
				string text3;
				if (this.TryGetChannel(s, ai, out text3))
				{
					websocket.Subscribe(subscriptionItem.Instrument.Name, text3);
				}
			}
		}

		/// <summary>
		/// The record is found by instrument id and nothing happens if it is missing. A Level2
		/// removal never deletes the record, even when it was the last subscription. Any other type
		/// also drops the shared ticker channel, so unsubscribing Quote while Last remains ends the
		/// ticker stream as well.
		/// </summary>
		private void Unsubscribe(GateIOInstrument s, GateIOSubscriptionType ai)
		{
			string item;
			if (s.InstrumentType == GateIOInstrumentType.Spot)
			{
				item = "spot";
			}
			else if (((GateIOContract)s).Root == UsdtRoot)
			{
				item = "futuresUSDT";
			}
			else
			{
				item = "futuresBTC";
			}
			GateIOWebsocket websocket;
			if (!this.websockets.TryGetValue(item, out websocket))
			{
				return;
			}
			GateIOSubscriptionItem subscriptionItem;
			if (!this.subscriptions.TryGetValue(s.GateIOInstrumentId, out subscriptionItem))
			{
				return;
			}
			if (ai == GateIOSubscriptionType.Level2)
			{
				string text;
				if (this.TryGetChannel(s, ai, out text))
				{
					subscriptionItem.RemoveSubscription(GateIOSubscriptionType.Level2);
					websocket.UnsubscribeOrderBook(subscriptionItem.Instrument.Name, text);
				}
			}
			else
			{
				string text2;
				if (subscriptionItem.HasSubscription(GateIOSubscriptionType.Ticker) && this.TryGetChannel(s, GateIOSubscriptionType.Ticker, out text2))
				{
					subscriptionItem.RemoveSubscription(GateIOSubscriptionType.Ticker);
					websocket.Unsubscribe(subscriptionItem.Instrument.Name, text2);
					if (s.InstrumentType == GateIOInstrumentType.Futures)
					{
						this.tickersUpdater.Remove(subscriptionItem.Ticker.SymbolId);
					}
				}
				string text3;
				if (subscriptionItem.HasSubscription(ai) && this.TryGetChannel(s, ai, out text3))
				{
					subscriptionItem.RemoveSubscription(ai);
					websocket.Unsubscribe(subscriptionItem.Instrument.Name, text3);
				}
				// The record is dropped only when it holds no subscription types, so a later
				// Subscribe starts from a fresh record.
				if (subscriptionItem.SubscriptionsCount == 0)
				{
					this.subscriptions.Remove(s.GateIOInstrumentId);
				}
			}
		}

		internal GateIOCurrencyPair[] GetCurrencyPairs(CancellationToken s, out string ai)
		{
			// On any error the message is in ai and the returned array is the default Data, which
			// is null.
			return this.GetRequest<GateIOCurrencyPair[]>(this.context.RestEndpoint + "/spot/currency_pairs", s, out ai, true, 0).Data;
		}

		/// <summary>
		/// Null or empty roots mean both USDT and BTC. The first root whose request fails ends the
		/// loop with an empty array, and contracts already loaded for other roots are discarded.
		/// </summary>
		internal GateIOContract[] GetContracts(CancellationToken s, out string ai, string[] roots = null)
		{
			ai = string.Empty;
			if (roots == null || roots.Length == 0)
			{
				roots = new string[]
				{
					UsdtRoot,
					BtcRoot
				};
			}
			List<GateIOContract> list = new List<GateIOContract>();
			foreach (string text in roots)
			{
				GateIOContract[] data = this.GetRequest<GateIOContract[]>(this.context.RestEndpoint + "/futures/" + text + "/contracts", s, out ai, true, 0).Data;
				if (!string.IsNullOrEmpty(ai))
				{
					return new GateIOContract[0];
				}
				foreach (GateIOContract contract in data)
				{
					// Root is stamped on each contract because Subscribe, Unsubscribe and the
					// futures URLs read it to pick the socket and path.
					contract.Root = text;
				}
				list.AddRange(data);
			}
			return list.ToArray();
		}

		/// <summary>
		/// Callback for tickersUpdater, and its error message is discarded. If neither futures flag
		/// is set the list is empty, and GetContracts then queries both roots.
		/// </summary>
		private GateIOContract[] LoadContracts(CancellationToken s)
		{
			List<string> list = new List<string>();
			if (this.useUsdtFutures)
			{
				list.Add(UsdtRoot);
			}
			if (this.useBtcFutures)
			{
				list.Add(BtcRoot);
			}
			string text;
			return this.GetContracts(s, out text, list.ToArray());
		}

		/// <summary>
		/// Spot pages forward with a from cursor and futures page backward with a to cursor. Each
		/// request asks for 100 candles, the same page size passed to LoadTimeRange, so a full page
		/// means another request. Other instrument types return null. The message returned is the
		/// one from the last request made.
		/// </summary>
		internal GateIOCandle[] GetCandles(GateIOInstrument s, DateTime? ai, DateTime? aj, GateIOCandlePeriod ak, GateIOHistoryType al, CancellationToken am, out string an)
		{
			GateIOCandle[] candles = null;
			string loadingError = string.Empty;
			if (s.InstrumentType == GateIOInstrumentType.Spot)
			{
				// The lambda assigns the captured loadingError on each page, so an earlier page's
				// error is replaced by the next request's result.
				candles = this.LoadTimeRange<GateIOCandle>(time =>
				{
					string url = $"{this.context.RestEndpoint}/spot/candlesticks?currency_pair={s.Name}&interval={EnumExtensions.GetEnumMember(ak)}&limit=100";
					if (ai.HasValue)
					{
						url += $"&from={new DateTimeOffset(time).ToUnixTimeSeconds()}";
					}
					return this.GetRequest<GateIOCandle[]>(url, am, out loadingError, true, 0).Data;
				}, ai.Value, aj.Value, GateIOMarketClient.GateIOTimeRangeLoadingType.FromTo, 100);
			}
			else if (s.InstrumentType == GateIOInstrumentType.Futures)
			{
				string root = ((GateIOContract)s).Root;
				candles = this.LoadTimeRange<GateIOCandle>(time =>
				{
					string url = $"{this.context.RestEndpoint}/futures/{root}/candlesticks?contract={s.Name}&interval={EnumExtensions.GetEnumMember(ak)}&limit=100";
					if (ai.HasValue)
					{
						url += $"&to={new DateTimeOffset(time).ToUnixTimeSeconds()}";
					}
					return this.GetRequest<GateIOCandle[]>(url, am, out loadingError, true, 0).Data;
				}, ai.Value, aj.Value, GateIOMarketClient.GateIOTimeRangeLoadingType.ToFrom, 100);
			}
			an = loadingError;
			return candles;
		}

		/// <summary>
		/// Pages backward from aj, adding a to parameter only when aj is not the default DateTime.
		/// Each request asks for 1000 trades while the page threshold given to LoadTimeRange is
		/// 100, so any page of at least 100 trades triggers another request.
		/// </summary>
		internal GateIOTrade[] GetTrades(GateIOInstrument s, DateTime ai, DateTime aj, CancellationToken ak, out string al)
		{
			string loadingError = string.Empty;
			GateIOTrade[] trades = this.LoadTimeRange<GateIOTrade>(time =>
			{
				string path;
				if (s.InstrumentType == GateIOInstrumentType.Spot)
				{
					path = "/spot/trades?currency_pair=";
				}
				else
				{
					path = "/futures/" + ((GateIOContract)s).Root + "/trades?currency_pair=";
				}
				StringBuilder stringBuilder = new StringBuilder().Append(this.context.RestEndpoint).Append("").Append(path).Append(s.Name);
				if (aj != default(DateTime))
				{
					stringBuilder.Append($"&to={time.ToUnixSeconds()}");
				}
				stringBuilder.Append("&limit=1000");
				return this.GetRequest<GateIOTrade[]>(stringBuilder.ToString(), ak, out loadingError, true, 0).Data;
			}, ai, aj, GateIOMarketClient.GateIOTimeRangeLoadingType.ToFrom, 100);
			al = loadingError;
			return trades;
		}

		/// <summary>
		/// Reads the body of the response produced by the delegate straight into a
		/// GateIOServerResponse. Any exception, including a null delegate or response, is logged
		/// and yields an empty response.
		/// </summary>
		private GateIOServerResponse ReadServerResponse(Func<HttpResponseMessage> s)
		{
			GateIOServerResponse response;
			try
			{
				using (Stream stream = ((s != null) ? s() : null).Content.ReadAsStreamAsync().Result)
				{
					using (StreamReader streamReader = new StreamReader(stream))
					{
						using (JsonTextReader jsonTextReader = new JsonTextReader(streamReader))
						{
							response = this.serializer.Deserialize<GateIOServerResponse>(jsonTextReader);
						}
					}
				}
			}
			catch (Exception ex)
			{
				Core.Instance.Loggers.Log(ex, null, (LoggingLevel)2, SpotWebsocketName);
				response = new GateIOServerResponse();
			}
			return response;
		}

		/// <summary>
		/// ResponseHeadersRead lets the body be streamed into the deserializer. The call blocks on
		/// Result, and the token cancels the HTTP send.
		/// </summary>
		private GateIORestResponse<T> GetRequest<T>(string s, CancellationToken ai, out string aj, bool ak = true, int al = 0)
		{
			return this.HandleRequest<T>(() => this.httpClient.GetAsync(s, HttpCompletionOption.ResponseHeadersRead, ai)?.Result, ai, out aj);
		}

		/// <summary>
		/// Status 200 and 201 deserialize the body as T. Any other status is read as GateIOError
		/// and reported as label_message with default Data. Exceptions from sending, cancelling or
		/// parsing are logged and their message returned, and callers treat any non-empty message
		/// as failure.
		/// </summary>
		protected GateIORestResponse<T> HandleRequest<T>(Func<HttpResponseMessage> s, CancellationToken ai, out string aj)
		{
			GateIORestResponse<T> restResponse;
			try
			{
				aj = string.Empty;
				HttpResponseMessage httpResponseMessage = (s != null) ? s() : null;
				using (Stream stream = httpResponseMessage.Content.ReadAsStreamAsync().Result)
				{
					using (StreamReader streamReader = new StreamReader(stream))
					{
						using (JsonTextReader jsonTextReader = new JsonTextReader(streamReader))
						{
							if (httpResponseMessage.StatusCode != HttpStatusCode.OK && httpResponseMessage.StatusCode != HttpStatusCode.Created)
							{
								GateIOError error = this.serializer.Deserialize<GateIOError>(jsonTextReader);
								aj = error.Label + "_" + error.Message;
								restResponse = new GateIORestResponse<T>();
							}
							else
							{
								T data = this.serializer.Deserialize<T>(jsonTextReader);
								restResponse = new GateIORestResponse<T>
								{
									Data = data
								};
							}
						}
					}
				}
			}
			catch (Exception ex)
			{
				Core.Instance.Loggers.Log(ex, null, (LoggingLevel)2, SpotWebsocketName);
				aj = ex.Message;
				restResponse = new GateIORestResponse<T>();
			}
			return restResponse;
		}

		/// <summary>
		/// Both futures sockets are created with the Futures type, so one futures handler serves
		/// USDT and BTC traffic alike.
		/// </summary>
		private void OnWebsocketMessage(JObject s, GateIOWebsocketType ai)
		{
			switch (ai)
			{
			case GateIOWebsocketType.Spot:
				this.ProcessSpotMessage(s);
				return;
			case GateIOWebsocketType.Futures:
				this.ProcessFuturesMessage(s);
				return;
			default:
				return;
			}
		}

		/// <summary>
		/// Reads event, time and channel from every frame. The time is parsed but not kept, so a
		/// frame without a numeric time throws here. Frames with an error field are logged and
		/// dropped, and only update events go on. Channel names match TryGetChannel: spot.tickers
		/// carries Last and becomes a GateIOTrade, and spot.trades carries the ticker stream and is
		/// merged through UpdateTicker.
		/// </summary>
		private void ProcessSpotMessage(JObject s)
		{
			string a = s.SelectToken("event").ToString();
			long.Parse(s.SelectToken("time").ToString());
			string a2 = s.SelectToken("channel").ToString();
			JToken jtoken = s.SelectToken("error");
			if (jtoken != null)
			{
				Core.Instance.Loggers.Log($"{SpotWebsocketName}_{a2} : {jtoken} : ", (LoggingLevel)1, null);
				return;
			}
			if (!(a == "update"))
			{
				return;
			}
			JToken jtoken2 = s.SelectToken("result");
			if (a2 == "spot.tickers")
			{
				GateIOTrade trade = jtoken2.ToObject<GateIOTrade>();
				GateIOSubscriptionItem subscriptionItem;
				if (!this.subscriptions.TryGetValue(trade.InstrumentId, out subscriptionItem))
				{
					return;
				}
				this.NewTrade?.Invoke(subscriptionItem.Instrument, trade);
			}
			else if (a2 == "spot.trades")
			{
				GateIOTicker ticker = jtoken2.ToObject<GateIOTicker>();
				GateIOSubscriptionItem subscriptionItem2;
				if (!this.subscriptions.TryGetValue(ticker.InstrumentId, out subscriptionItem2) || !subscriptionItem2.UpdateTicker(ticker))
				{
					return;
				}
				// TickerUpdated fires only when UpdateTicker reports that the stored ticker
				// accepted the update.
				this.TickerUpdated?.Invoke(subscriptionItem2.Instrument, subscriptionItem2.Ticker);
			}
			else if (a2 == "spot.book_ticker")
			{
				GateIOBookTicker bookTicker = jtoken2.ToObject<GateIOBookTicker>();
				GateIOSubscriptionItem subscriptionItem3;
				if (!this.subscriptions.TryGetValue(bookTicker.InstrumentId, out subscriptionItem3))
				{
					return;
				}
				this.NewBookTicker?.Invoke(subscriptionItem3.Instrument, bookTicker);
			}
			else if (a2 == "spot.order_book_update")
			{
				GateIOOrderBook orderBook = jtoken2.ToObject<GateIOOrderBook>();
				GateIOSubscriptionItem subscriptionItem4;
				if (!this.subscriptions.TryGetValue(orderBook.InstrumentId, out subscriptionItem4))
				{
					return;
				}
				this.NewOrderBook?.Invoke(subscriptionItem4.Instrument, orderBook);
			}
		}

		/// <summary>
		/// Futures frames go through the same checks as spot frames. Ticker and public-trade
		/// results are arrays, so one frame can raise several events. Book-ticker ids are
		/// reformatted before lookup. Order book frames arrive with event all rather than update.
		/// </summary>
		private void ProcessFuturesMessage(JObject s)
		{
			string a = s.SelectToken("event").ToString();
			long.Parse(s.SelectToken("time").ToString());
			string a2 = s.SelectToken("channel").ToString();
			JToken jtoken = s.SelectToken("error");
			if (jtoken != null)
			{
				Core.Instance.Loggers.Log($"{SpotWebsocketName}_{a2} : {jtoken} : ", (LoggingLevel)1, null);
				return;
			}
			if (a == "update")
			{
				JToken jtoken2 = s.SelectToken("result");
				if (a2 == "futures.tickers")
				{
					foreach (GateIOTrade trade in jtoken2.ToObject<GateIOTrade[]>())
					{
						GateIOSubscriptionItem subscriptionItem;
						if (this.subscriptions.TryGetValue(trade.InstrumentId, out subscriptionItem))
						{
							this.NewTrade?.Invoke(subscriptionItem.Instrument, trade);
						}
					}
				}
				else if (a2 == "futures.public_trades")
				{
					foreach (GateIOTicker ticker in jtoken2.ToObject<GateIOTicker[]>())
					{
						GateIOSubscriptionItem subscriptionItem2;
						if (this.subscriptions.TryGetValue(ticker.InstrumentId, out subscriptionItem2) && subscriptionItem2.UpdateTicker(ticker))
						{
							this.TickerUpdated?.Invoke(subscriptionItem2.Instrument, subscriptionItem2.Ticker);
						}
					}
				}
				else if (a2 == "futures.book_ticker")
				{
					GateIOBookTicker bookTicker = jtoken2.ToObject<GateIOBookTicker>();
					// The raw contract id is passed through FormatInstrumentId so it matches the
					// GateIOInstrumentId keys stored by Subscribe.
					bookTicker.InstrumentId = GateIOSymbolHelper.FormatInstrumentId(GateIOInstrumentType.Futures, bookTicker.InstrumentId);
					GateIOSubscriptionItem subscriptionItem3;
					if (this.subscriptions.TryGetValue(bookTicker.InstrumentId, out subscriptionItem3))
					{
						this.NewBookTicker?.Invoke(subscriptionItem3.Instrument, bookTicker);
					}
				}
			}
			else if (a == "all")
			{
				JToken jtoken3 = s.SelectToken("result");
				if (a2 == "futures.order_book_update")
				{
					GateIOOrderBook orderBook = jtoken3.ToObject<GateIOOrderBook>();
					GateIOSubscriptionItem subscriptionItem4;
					if (this.subscriptions.TryGetValue(orderBook.InstrumentId, out subscriptionItem4))
					{
						this.NewOrderBook?.Invoke(subscriptionItem4.Instrument, orderBook);
					}
				}
			}
		}

		/// <summary>
		/// Called by tickersUpdater for each polled contract ticker; the event is raised only for
		/// subscribed instruments whose stored ticker accepted the update.
		/// </summary>
		private void OnContractTickerUpdated(GateIOContractTicker s)
		{
			GateIOSubscriptionItem subscriptionItem;
			if (!this.subscriptions.TryGetValue(s.SymbolId, out subscriptionItem) || !subscriptionItem.UpdateTicker(s))
			{
				return;
			}
			this.TickerUpdated?.Invoke(subscriptionItem.Instrument, subscriptionItem.Ticker);
		}

		/// <summary>
		/// The dictionary key here must equal the one Subscribe and Unsubscribe compute for spot
		/// instruments.
		/// </summary>
		protected virtual void CreateSpotWebsocket()
		{
			GateIOWebsocket websocket = new GateIOWebsocket(this.context.PublicSpotWebsoketEndpoint, GateIOWebsocketType.Spot, true);
			websocket.NewMessage += new Action<JObject, GateIOWebsocketType>(this.OnWebsocketMessage);
			this.websockets["spot"] = websocket;
			this.useSpot = true;
		}

		/// <summary>
		/// Uses the futuresUSDT key, which Subscribe selects for contracts whose Root equals
		/// UsdtRoot.
		/// </summary>
		protected virtual void CreateUsdtFuturesWebsocket()
		{
			GateIOWebsocket websocket = new GateIOWebsocket(this.context.PublicFuturesUSDTWebsoketEndpoint, GateIOWebsocketType.Futures, true);
			websocket.NewMessage += new Action<JObject, GateIOWebsocketType>(this.OnWebsocketMessage);
			this.websockets["futuresUSDT"] = websocket;
			this.useUsdtFutures = true;
		}

		/// <summary>
		/// Uses the futuresBTC key, which Subscribe selects for any futures contract whose root is
		/// not UsdtRoot.
		/// </summary>
		protected virtual void CreateBtcFuturesWebsocket()
		{
			GateIOWebsocket websocket = new GateIOWebsocket(this.context.PublicFuturesBTCWebsoketEndpoint, GateIOWebsocketType.Futures, true);
			websocket.NewMessage += new Action<JObject, GateIOWebsocketType>(this.OnWebsocketMessage);
			this.websockets["futuresBTC"] = websocket;
			this.useBtcFutures = true;
		}

		/// <summary>
		/// The provider is updated only when the request succeeded and no cancellation was
		/// requested. A cancelled call with no error leaves ai empty, so Connect carries on.
		/// </summary>
		private void UpdateCurrencyPairs(CancellationToken s, out string ai)
		{
			ai = string.Empty;
			GateIOCurrencyPair[] array = this.GetCurrencyPairs(s, out ai);
			if (s.IsCancellationRequested || !string.IsNullOrEmpty(ai))
			{
				return;
			}
			this.symbolsProvider.Update(array);
		}

		/// <summary>
		/// Same rule as UpdateCurrencyPairs; a failure on any root leaves the contracts provider
		/// unchanged.
		/// </summary>
		private void UpdateContracts(CancellationToken s, out string ai, params string[] roots)
		{
			ai = string.Empty;
			GateIOContract[] array = this.GetContracts(s, out ai, roots);
			if (s.IsCancellationRequested || !string.IsNullOrEmpty(ai))
			{
				return;
			}
			this.contractsProvider.Update(array);
		}

		/// <summary>
		/// Maps a subscription type to a channel name for the instrument's market. Types without a
		/// case, such as Mark, leave aj null, and the method returns false.
		/// </summary>
		protected virtual bool TryGetChannel(GateIOInstrument s, GateIOSubscriptionType ai, out string aj)
		{
			aj = null;
			switch (ai)
			{
			case GateIOSubscriptionType.Last:
				if (s.InstrumentType == GateIOInstrumentType.Spot)
				{
					aj = "spot.tickers";
				}
				else
				{
					aj = "futures.tickers";
				}
				break;
			case GateIOSubscriptionType.Level2:
				if (s.InstrumentType == GateIOInstrumentType.Spot)
				{
					aj = "spot.order_book_update";
				}
				else
				{
					aj = "futures.order_book_update";
				}
				break;
			case GateIOSubscriptionType.Quote:
				if (s.InstrumentType == GateIOInstrumentType.Spot)
				{
					aj = "spot.book_ticker";
				}
				else
				{
					aj = "futures.book_ticker";
				}
				break;
			case GateIOSubscriptionType.Ticker:
				if (s.InstrumentType == GateIOInstrumentType.Spot)
				{
					aj = "spot.trades";
				}
				else
				{
					aj = "futures.public_trades";
				}
				break;
			}
			return aj != null;
		}

		/// <summary>
		/// The spot path has no query, while the futures path ends with contract= and expects the
		/// caller to append the contract name.
		/// </summary>
		protected bool TryGetTickersPath(GateIOInstrument s, out string ai)
		{
			ai = null;
			switch (s.InstrumentType)
			{
			case GateIOInstrumentType.Spot:
				ai = "/spot/tickers";
				break;
			case GateIOInstrumentType.Futures:
				string root = ((GateIOContract)s).Root;
				ai = "/futures/" + root + "/tickers?contract=";
				break;
			}
			return ai != null;
		}

		/// <summary>
		/// Pages a history source until an empty page, a short page or an item older than ai. The
		/// cursor starts at ai for FromTo and at aj for ToFrom. Items outside ai to aj are skipped.
		/// The next cursor is the time of the item processed just before the last one. With page
		/// times 10, 20, 30 all in range, both modes move the cursor to 20, so consecutive pages
		/// overlap.
		/// </summary>
		protected T[] LoadTimeRange<T>(Func<DateTime, T[]> s, DateTime ai, DateTime aj, GateIOMarketClient.GateIOTimeRangeLoadingType ak, int al = 100) where T : GateIOTime
		{
			List<T> list = new List<T>();
			DateTime t = ai;
			DateTime t2 = aj;
			bool flag = true;
			DateTime dateTime = ak == GateIOMarketClient.GateIOTimeRangeLoadingType.FromTo ? t : t2;
			while (flag)
			{
				T[] array = s(dateTime);
				if (array.Count<T>() == 0)
				{
					break;
				}
				if (ak == GateIOMarketClient.GateIOTimeRangeLoadingType.FromTo)
				{
					T t3 = array.First<T>();
					foreach (T t4 in array)
					{
						if (!(t4.Time < ai))
						{
							if (aj >= t4.Time)
							{
								list.Add(t4);
							}
							dateTime = t3.Time;
							t3 = t4;
						}
					}
					if (flag)
					{
						// FromTo continues only on a page of exactly al items, and it does not
						// stop for items past aj.
						flag = (array.Count<T>() == al);
					}
				}
				else if (ak == GateIOMarketClient.GateIOTimeRangeLoadingType.ToFrom)
				{
					T t5 = array.First<T>();
					// ToFrom walks each page from its last element to its first, and results are
					// appended in that order.
					for (int j = array.Count<T>() - 1; j >= 0; j--)
					{
						// Any item older than ai stops paging after this page, but the rest of the
						// page is still examined.
						if (array[j].Time < ai)
						{
							flag = false;
						}
						else
						{
							if (aj >= array[j].Time)
							{
								list.Add(array[j]);
							}
							dateTime = t5.Time;
							t5 = array[j];
						}
					}
					if (flag)
					{
						// ToFrom continues on a page of al or more items, which lets larger REST
						// pages keep paging.
						flag = (array.Count<T>() >= al);
					}
				}
			}
			return list.ToArray();
		}

		/// <summary>
		/// Used as the logger source name for REST and message-processing logs, including those
		/// from futures frames.
		/// </summary>
		protected const string SpotWebsocketName = "spotWebsocket";

		protected const string FuturesUsdtWebsocketName = "futuresUSDTWebsocket";

		protected const string FuturesBtcWebsocketName = "futuresBTCWebsocket";

		/// <summary>
		/// Root values are both REST path segments and the values stored in GateIOContract.Root,
		/// which Subscribe compares against.
		/// </summary>
		protected const string UsdtRoot = "usdt";

		protected const string BtcRoot = "btc";

		protected readonly GateIOApiContext context;

		private readonly HttpClient httpClient;

		private readonly JsonSerializer serializer;

		/// <summary>
		/// Keyed by spot, futuresUSDT and futuresBTC; an entry exists only for markets enabled in
		/// settings when the client was built.
		/// </summary>
		protected readonly ConcurrentDictionary<string, GateIOWebsocket> websockets;

		private readonly GateIOInstrumentsProvider<GateIOCurrencyPair> symbolsProvider;

		private readonly GateIOInstrumentsProvider<GateIOContract> contractsProvider;

		/// <summary>
		/// Keyed by GateIOInstrumentId; read by the message handlers, which use it both to find the
		/// instrument and to filter out unsubscribed ones.
		/// </summary>
		private Dictionary<string, GateIOSubscriptionItem> subscriptions;

		private object subscriptionsLocker;

		/// <summary>
		/// Set only by the Create methods, and it decides which instrument lists Connect and
		/// LoadContracts load.
		/// </summary>
		private bool useSpot;

		private bool useUsdtFutures;

		private bool useBtcFutures;

		private readonly GateIOContractTickersUpdater tickersUpdater;

		/// <summary>
		/// FromTo pages forward from the range start; ToFrom pages backward from the range end.
		/// </summary>
		[Obfuscation(Exclude = true)]
		protected enum GateIOTimeRangeLoadingType
		{
			FromTo,
			ToFrom
		}
	}
}
