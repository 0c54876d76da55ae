/*
 * Connects to the WooX exchange and serves market data to the platform in two ways: blocking REST
 * requests for symbols, assets, futures info, candles and trades, and WebSocket streams run by a
 * shared stream connection manager. Subscriptions are counted per symbol in WooXSymbolSubscription
 * objects and indexed by stream name, so incoming stream messages can be routed back to their
 * symbol and raised as typed events. Every REST call passes through a rate-limit waiter, is timed,
 * and turns failures into responses that carry a message instead of throwing. A static registry of
 * connected connectors lets any instance resolve topic types for the stream adapter.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Net.Http;
using System.Text;
using System.Threading;
using StreamConnectionManager;
using StreamConnectionManager.Abstractions;
using StreamConnectionManager.Business;
using StreamConnectionManager.Models;
using Newtonsoft.Json;
using WooXVendor.API;
using WooXVendor.API.RequestBuilders;
using Newtonsoft.Json.Linq;
using TradingPlatform.BusinessLayer;
using WooXVendor.Common.ConnectorManager;
using WooXVendor.Core;
using WooXVendor.Models;

namespace WooXVendor.Connection
{
	internal class WooXConnector : IWooXMarketTopicTypeParser, ISymbolSubscriptionOwner
	{
		/// <summary>
		/// Builds the HTTP client, the empty subscription maps and a stream listener, then
		/// registers the listener with the stream connection manager factory. Reconnection is
		/// always allowed, pings run every 10 seconds, and adapters come from CreateStreamAdapter.
		/// The serializer copies the null handling of serializerSettings, so REST and stream
		/// parsing both skip null values.
		/// </summary>
		public WooXConnector(WooXConnectionSettings settings)
		{
			this.waiters = global::WooXConnector.WooXRateLimits.Instance;
			this.settings = settings;
			this.httpClient = new HttpClient();
			this.subscriptionsByTopic = new ConcurrentDictionary<string, WooXSymbolSubscription>();
			this.subscriptionsBySymbol = new ConcurrentDictionary<WooXSymbol, WooXSymbolSubscription>();
			// The listener id is the application id with a fixed suffix and a number of its own, so
			// each connector gets a listener of its own (also one of the same application id).
			this.streamListener = new WooXStreamListener(this.settings.ApplicationId + StringTable.ListenerIdSuffix() + Guid.NewGuid().ToString("N"), this.settings.MarketWs);
			this.streamConnectionManager = StreamConnectionManagerFactory.RegisterListener(this.streamListener, new StreamConnectionManagerConfig
			{
				Endpoint = this.settings.MarketWs,
				Limits = new StreamConnectionManagerLimits(50, 50, 1),
				PingPeriod = new TimeSpan?(TimeSpan.FromSeconds(10.0)),
				IsReconnectionAllowedPredicate = ((StreamConnectionKey _) => true),
				StreamAdapterFactory = new StreamAdapterFactory(this.CreateStreamAdapter)
			});
			this.serializerSettings = new JsonSerializerSettings
			{
				NullValueHandling = NullValueHandling.Ignore
			};
			this.serializer = new JsonSerializer
			{
				NullValueHandling = this.serializerSettings.NullValueHandling
			};
		}

		internal event TradeHandler TradeReceived;

		internal event MarkPriceHandler MarkPriceReceived;

		internal event QuoteHandler QuoteReceived;

		internal event TickerHandler TickerReceived;

		internal event WooXOrderBookEventHandler OrderBookUpdated;

		internal event WooXOrderBookEventHandler OrderBookResynced;

		/// <summary>
		/// Set to false by Disconnect and by the stream handlers when the connection drops or a
		/// critical error arrives.
		/// </summary>
		internal virtual bool IsConnected
		{
			get
			{
				return this.isConnected;
			}
			set
			{
				this.isConnected = value;
			}
		}

		/// <summary>
		/// Measured by the stream connection manager, unlike RoundTripTime, which times the last
		/// REST request.
		/// </summary>
		internal virtual TimeSpan PingTime
		{
			get
			{
				return this.streamConnectionManager.Ping;
			}
		}

		internal TimeSpan RoundTripTime
		{
			get
			{
				return this.roundTripTime;
			}
			private set
			{
				this.roundTripTime = value;
			}
		}

		/// <summary>
		/// Opens no socket here: it attaches the message and connection handlers and adds this
		/// instance to the static registry so TryParse can see its topics. Streams open later
		/// through the Subscribe calls. The result is true on each call and error stays null.
		/// </summary>
		internal virtual bool Connect(CancellationToken cancellationToken, out string error)
		{
			error = null;
			this.streamListener.OnMessageReceived += this.OnStreamMessage;
			WooXConnector.connectors[this] = true;
			this.streamConnectionManager.Error += new EventHandler<StreamConnectionEventArgs>(this.OnStreamConnectionError);
			this.streamConnectionManager.Log += new EventHandler<StreamConnectionEventArgs>(this.OnStreamConnectionLog);
			this.streamConnectionManager.StreamConnectionDisconnected += new EventHandler<StreamConnectionEventArgs>(this.OnStreamConnectionDisconnected);
			this.IsConnected = true;
			return this.IsConnected;
		}

		/// <summary>
		/// Order matters: the connector leaves the registry and the topic map is cleared first, so
		/// TryParse and OnStreamMessage stop matching its streams before any subscription is
		/// disposed.
		/// </summary>
		internal virtual void Disconnect()
		{
			this.IsConnected = false;
			WooXConnector.connectors.TryRemove(this, out _);
			ConcurrentDictionary<string, WooXSymbolSubscription> concurrentDictionary = this.subscriptionsByTopic;
			if (concurrentDictionary != null)
			{
				concurrentDictionary.Clear();
			}
			ConcurrentDictionary<WooXSymbol, WooXSymbolSubscription> concurrentDictionary2 = this.subscriptionsBySymbol;
			if (concurrentDictionary2 != null)
			{
				foreach (WooXSymbolSubscription subscription in concurrentDictionary2.Values)
				{
					subscription.Dispose();
				}
				this.subscriptionsBySymbol.Clear();
			}
			IStreamConnectionManager streamConnectionManager = this.streamConnectionManager;
			if (streamConnectionManager != null)
			{
				streamConnectionManager.Error -= new EventHandler<StreamConnectionEventArgs>(this.OnStreamConnectionError);
				streamConnectionManager.Log -= new EventHandler<StreamConnectionEventArgs>(this.OnStreamConnectionLog);
				streamConnectionManager.StreamConnectionDisconnected -= new EventHandler<StreamConnectionEventArgs>(this.OnStreamConnectionDisconnected);
			}
			WooXStreamListener listener = this.streamListener;
			if (listener != null)
			{
				listener.OnMessageReceived -= this.OnStreamMessage;
				// Unregistering removes this listener from the shared stream manager, so later
				// subscribe calls on this instance would go to a listener the manager no longer
				// holds.
				StreamConnectionManagerFactory.UnregisterListener(this.streamListener);
			}
		}

		/// <summary>
		/// Loads the symbol list through the public REST API under the symbols rate limiter. A
		/// failed request gives its error text and an empty array, never null.
		/// </summary>
		internal WooXSymbol[] GetSymbols(CancellationToken cancellationToken, out string error)
		{
			WooXRestResponse<WooXSymbol[]> response;
			using (WooXPublicRequestBuilder wooXPublicRequestBuilder = new WooXPublicRequestBuilder())
			{
				string text = wooXPublicRequestBuilder.BuildUrl(this.settings.RestAPI, StringTable.SymbolsPath());
				response = this.GetRestResponse<WooXSymbol[]>(text, this.waiters.GetSymbolsWaiter, cancellationToken);
			}
			error = response.FormattedError;
			return response.Result ?? new WooXSymbol[0];
		}

		/// <summary>
		/// Same pattern as GetSymbols for the asset list: error text from the response, and an
		/// empty array when there is no result.
		/// </summary>
		internal WooXAsset[] GetAssets(CancellationToken cancellationToken, out string error)
		{
			WooXRestResponse<WooXAsset[]> response;
			using (WooXPublicRequestBuilder wooXPublicRequestBuilder = new WooXPublicRequestBuilder())
			{
				string text = wooXPublicRequestBuilder.BuildUrl(this.settings.RestAPI, StringTable.AssetsPath());
				response = this.GetRestResponse<WooXAsset[]>(text, this.waiters.GetAssetsWaiter, cancellationToken);
			}
			error = response.FormattedError;
			return response.Result ?? new WooXAsset[0];
		}

		/// <summary>
		/// Loads candles page by page, 5000 per page, through LoadPages. Only the error of the last
		/// page requested is kept, because each page overwrites pageError.
		/// </summary>
		internal WooXHistoricalKline[] GetHistoryCandles(WooXSymbol symbol, WooXCandlePeriod period, DateTime from, DateTime to, CancellationToken cancellationToken, out string error)
		{
			int pageSize = 5000;
			string pageError = null;
			WooXHistoricalKline[] array = this.LoadPages<WooXHistoricalKline>(delegate(int page)
			{
				using (WooXPublicRequestBuilder requestBuilder = new WooXPublicRequestBuilder().AddParameter(StringTable.SymbolParam(), symbol.SymbolId).AddParameter(StringTable.TypeParam(), period.GetEnumMember()).AddParameter(StringTable.StartTimeParam(), from.ToUnixMilliseconds()).AddParameter(StringTable.EndTimeParam(), to.ToUnixMilliseconds()).AddParameter(StringTable.PageParam(), (long)page).AddParameter(StringTable.SizeParam(), (long)pageSize))
				{
					string text = requestBuilder.BuildUrl(this.settings.HistoricalKlineRestAPI, StringTable.KlineHistoryPath());
					WooXRestResponse<WooXPagedResponse<WooXHistoricalKline[]>> response = this.GetRestResponse<WooXPagedResponse<WooXHistoricalKline[]>>(text, this.waiters.GetHistoryCandlesWaiter, cancellationToken);
					pageError = response.FormattedError;
					return response.Result;
				}
			}, cancellationToken);
			error = pageError;
			return array;
		}

		/// <summary>
		/// Fetches at most 500 of the latest trades in a single request, with no time range and no
		/// paging.
		/// </summary>
		internal WooXHistoryTrade[] GetRecentTrades(WooXSymbol symbol, CancellationToken cancellationToken, out string error)
		{
			int limit = 500;
			WooXRestResponse<WooXHistoryTrade[]> response;
			using (WooXPublicRequestBuilder wooXPublicRequestBuilder = new WooXPublicRequestBuilder().AddParameter(StringTable.SymbolParam(), symbol.SymbolId).AddParameter(StringTable.LimitParam(), (long)limit))
			{
				string text = wooXPublicRequestBuilder.BuildUrl(this.settings.RestAPI, StringTable.MarketTradesPath());
				response = this.GetRestResponse<WooXHistoryTrade[]>(text, this.waiters.GetHistoryTickWaiter, cancellationToken);
			}
			error = response.FormattedError;
			return response.Result ?? new WooXHistoryTrade[0];
		}

		/// <summary>
		/// Only the start time goes to the server. The end bound is enforced on the client by
		/// LoadPagesInRange, which also drops rows at or before from.
		/// </summary>
		internal WooXHistoryTrade[] GetHistoryTrades(WooXSymbol symbol, DateTime from, DateTime to, CancellationToken cancellationToken, out string error)
		{
			int pageSize = 5000;
			string pageError = null;
			WooXHistoryTrade[] array = this.LoadPagesInRange<WooXHistoryTrade>(delegate(int page)
			{
				using (WooXPublicRequestBuilder requestBuilder = new WooXPublicRequestBuilder().AddParameter(StringTable.SymbolParam(), symbol.SymbolId).AddParameter(StringTable.StartTimeParam(), from.ToUnixMilliseconds()).AddParameter(StringTable.PageParam(), (long)page).AddParameter(StringTable.SizeParam(), (long)pageSize))
				{
					string text = requestBuilder.BuildUrl(this.settings.HistoricalKlineRestAPI, StringTable.TradeHistoryPath());
					WooXRestResponse<WooXPagedResponse<WooXHistoryTrade[]>> response = this.GetRestResponse<WooXPagedResponse<WooXHistoryTrade[]>>(text, this.waiters.GetHistoryTickWaiter, cancellationToken);
					pageError = response.FormattedError;
					return response.Result;
				}
			}, from, to, cancellationToken);
			error = pageError;
			return array;
		}

		/// <summary>
		/// Futures info follows the same single-request pattern as GetSymbols and returns an empty
		/// array on failure.
		/// </summary>
		internal WooXFuturesInfo[] GetFuturesInfo(CancellationToken cancellationToken, out string error)
		{
			WooXRestResponse<WooXFuturesInfo[]> response;
			using (WooXPublicRequestBuilder wooXPublicRequestBuilder = new WooXPublicRequestBuilder())
			{
				string text = wooXPublicRequestBuilder.BuildUrl(this.settings.RestAPI, StringTable.FuturesPath());
				response = this.GetRestResponse<WooXFuturesInfo[]>(text, this.waiters.GetFuturesInfoWaiter, cancellationToken);
			}
			error = response.FormattedError;
			return response.Result ?? new WooXFuturesInfo[0];
		}

		/// <summary>
		/// Returns true only when the symbol has a live subscription that has already stored a
		/// quote. A subscription that has not yet received a quote gives false.
		/// </summary>
		internal bool TryGetLastQuote(WooXSymbol symbol, out WooXQuote quote)
		{
			WooXSymbolSubscription subscription;
			if (this.subscriptionsBySymbol.TryGetValue(symbol, out subscription))
			{
				quote = subscription.LastQuote;
			}
			else
			{
				quote = null;
			}
			return quote != null;
		}

		internal void SubscribeQuotes(WooXSymbol symbol)
		{
			this.UpdateSubscription(symbol, StringTable.QuoteTopic(), true, false);
		}

		internal void UnsubscribeQuotes(WooXSymbol symbol)
		{
			this.UpdateSubscription(symbol, StringTable.QuoteTopic(), false, false);
		}

		internal void SubscribeTrades(WooXSymbol symbol)
		{
			this.UpdateSubscription(symbol, StringTable.TradeTopic(), true, false);
		}

		internal void UnsubscribeTrades(WooXSymbol symbol)
		{
			this.UpdateSubscription(symbol, StringTable.TradeTopic(), false, false);
		}

		internal void SubscribeOrderBook(WooXSymbol symbol)
		{
			this.UpdateSubscription(symbol, StringTable.OrderBookTopic(), true, false);
		}

		internal void UnsubscribeOrderBook(WooXSymbol symbol)
		{
			this.UpdateSubscription(symbol, StringTable.OrderBookTopic(), false, false);
		}

		internal void SubscribeMarkPrice(WooXSymbol symbol)
		{
			this.UpdateSubscription(symbol, StringTable.MarkPriceTopic(), true, false);
		}

		internal void UnsubscribeMarkPrice(WooXSymbol symbol)
		{
			this.UpdateSubscription(symbol, StringTable.MarkPriceTopic(), false, false);
		}

		/// <summary>
		/// Holds the reference counting for stream subscriptions. A stream is named symbol id +
		/// separator + topic and is sent to the stream manager only when the subscription's
		/// IsConnected checks show a change. Main topics pull in inner companion streams. Example:
		/// the first SubscribeQuotes on a spot symbol creates the subscription, subscribes the
		/// quote stream and then recurses with inner=true for the ticker. A later SubscribeTrades
		/// finds HasMainSubscription already true and adds no second ticker. The inner calls never
		/// recurse again because isNewStream is false for them.
		/// </summary>
		private void UpdateSubscription(WooXSymbol symbol, string topic, bool subscribe, bool inner = false)
		{
			string streamName = WooXConnector.CreateStreamName(topic, symbol);
			bool streamChanged;
			bool isNewStream;
			if (subscribe)
			{
				WooXSymbolSubscription subscription;
				if (!this.subscriptionsBySymbol.TryGetValue(symbol, out subscription))
				{
					this.subscriptionsBySymbol[symbol] = subscription = new WooXSymbolSubscription(symbol, this);
					subscription.OrderBookManager.DepthUpdated += this.OrderBookUpdated;
					subscription.OrderBookManager.SnapshotReceived += this.OrderBookResynced;
				}
				// Read before Subscribe so it reflects whether this symbol had any main topic
				// before this call.
				isNewStream = !inner && !subscription.HasMainSubscription;
				subscription.Subscribe(streamName, topic, inner);
				// This map is what OnStreamMessage and TryParse use to route data by stream name,
				// so it must be filled before the stream starts delivering.
				this.subscriptionsByTopic[streamName] = subscription;
				// The subscribe request goes out unless both IsConnected checks already report the
				// stream as held.
				streamChanged = !subscription.IsConnected(streamName, true) || !subscription.IsConnected(streamName, false);
			}
			else
			{
				WooXSymbolSubscription subscription;
				if (!this.subscriptionsBySymbol.TryGetValue(symbol, out subscription))
				{
					return;
				}
				subscription.Unsubscribe(streamName, inner);
				WooXSymbolSubscription removed;
				this.subscriptionsByTopic.TryRemove(streamName, out removed);
				// Read after Unsubscribe here, so it is true when the last main topic has just
				// gone and the inner companion streams must be released too.
				isNewStream = !inner && !subscription.HasMainSubscription;
				// The unsubscribe request goes out only when neither IsConnected check still holds
				// the stream.
				streamChanged = !subscription.IsConnected(streamName, true) && !subscription.IsConnected(streamName, false);
				// For a main topic the inner streams are usually still held at this point, so the
				// removal and disposal can happen in the recursive inner calls instead.
				if (!subscription.HasMainSubscription && !subscription.HasInnerSubscription)
				{
					this.subscriptionsBySymbol.TryRemove(symbol, out removed);
					subscription.OrderBookManager.DepthUpdated -= this.OrderBookUpdated;
					subscription.OrderBookManager.SnapshotReceived -= this.OrderBookResynced;
					subscription.Dispose();
				}
			}
			if (streamChanged)
			{
				StreamMetadata[] array = new StreamMetadata[]
				{
					new StreamMetadata
					{
						Name = streamName,
						Topic = topic
					}
				};
				if (subscribe)
				{
					this.streamConnectionManager.Subscribe(this.streamListener, array, null);
				}
				else
				{
					this.streamConnectionManager.Unsubscribe(this.streamListener, array, null);
				}
			}
			if (isNewStream)
			{
				// Ticker data is kept for every symbol. Futures also take open interest and
				// funding rate, which OnStreamMessage stores and passes on with the next ticker.
				this.UpdateSubscription(symbol, StringTable.TickerTopic(), subscribe, true);
				if (symbol.SymbolType == WooXSymbolType.Futures)
				{
					this.UpdateSubscription(symbol, StringTable.OpenInterestTopic(), subscribe, true);
					this.UpdateSubscription(symbol, StringTable.FundingRateTopic(), subscribe, true);
				}
			}
		}

		/// <summary>
		/// An event without an error object is logged at System level only. With an error, code,
		/// critical flag, sender and text are joined into one Error line, and only a critical error
		/// marks the connector as disconnected.
		/// </summary>
		protected void OnStreamConnectionError(object sender, StreamConnectionEventArgs e)
		{
			if (e.Error == null)
			{
				string text = $"{StringTable.ConnectionErrorPrefix()}{sender}{StringTable.ConnectionErrorSuffix()}";
				TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(text, LoggingLevel.System, this.settings.ConnectionName);
				return;
			}
			StringBuilder logMessage = new StringBuilder();
			if (e.Error.Code != null)
			{
				logMessage.Append('[').Append(e.Error.Code.Value).Append(']').Append(' ');
			}
			if (e.Error.IsCritical)
			{
				logMessage.Append(StringTable.CriticalLabel());
			}
			if (sender != null)
			{
				logMessage.Append('(').Append(sender).Append(')').Append(' ');
			}
			if (!string.IsNullOrEmpty(e.Error.Text))
			{
				logMessage.Append(e.Error.Text).Append(' ');
			}
			TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(logMessage.ToString(), LoggingLevel.Error, this.settings.ConnectionName);
			if (e.Error.IsCritical)
			{
				this.IsConnected = false;
			}
		}

		/// <summary>
		/// Passes the manager's log text to the platform log and ignores empty text.
		/// </summary>
		protected void OnStreamConnectionLog(object sender, StreamConnectionEventArgs e)
		{
			if (string.IsNullOrEmpty(e.Text))
			{
				return;
			}
			TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(e.Text, LoggingLevel.System, this.settings.ConnectionName);
		}

		/// <summary>
		/// A disconnect without an error always clears IsConnected. A disconnect with an error is
		/// logged like OnStreamConnectionError and clears IsConnected only when the error is
		/// critical.
		/// </summary>
		protected void OnStreamConnectionDisconnected(object sender, StreamConnectionEventArgs e)
		{
			if (e.Error == null)
			{
				string logMessage = $"{StringTable.DisconnectedPrefix()}{sender}{StringTable.DisconnectedSuffix()}";
				TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(logMessage, this.settings.ConnectionName, LoggingLevel.System, null);
				this.IsConnected = false;
				return;
			}
			StringBuilder logMessage2 = new StringBuilder();
			if (e.Error.Code != null)
			{
				logMessage2.Append('[').Append(e.Error.Code.Value).Append(']').Append(' ');
			}
			if (e.Error.IsCritical)
			{
				logMessage2.Append(StringTable.CriticalLabel()).Append(' ');
			}
			if (sender != null)
			{
				logMessage2.Append('(').Append(sender).Append(')').Append(' ');
			}
			if (!string.IsNullOrEmpty(e.Error.Text))
			{
				logMessage2.Append(e.Error.Text).Append(' ');
			}
			TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(logMessage2.ToString(), LoggingLevel.Error, this.settings.ConnectionName);
			if (e.Error.IsCritical)
			{
				this.IsConnected = false;
			}
		}

		/// <summary>
		/// Routes a parsed stream message by its stream name to the owning subscription and
		/// dispatches on the runtime type. Messages for stream names not in the map are dropped.
		/// </summary>
		private void OnStreamMessage(StreamMetadata metadata, object message)
		{
			WooXSymbolSubscription subscription;
			if (!this.subscriptionsByTopic.TryGetValue(metadata.Name, out subscription))
			{
				return;
			}
			WooXTradeUpdate trade = message as WooXTradeUpdate;
			if (trade != null)
			{
				// Trades are raised every time, without any check against stored state.
				this.TradeReceived?.Invoke(subscription.Symbol, trade);
				return;
			}
			WooXQuote quote = message as WooXQuote;
			if (quote != null)
			{
				// A quote is raised only when the subscription accepts it as an update, which also
				// makes it the value TryGetLastQuote returns.
				if (subscription.TryUpdate(quote))
				{
					this.QuoteReceived?.Invoke(subscription.Symbol, quote);
				}
				return;
			}
			WooXDepthUpdate orderBookUpdate = message as WooXDepthUpdate;
			if (orderBookUpdate != null)
			{
				// Depth updates are not raised here. The order book manager raises DepthUpdated or
				// SnapshotReceived, which UpdateSubscription wired to OrderBookUpdated and
				// OrderBookResynced.
				subscription.OrderBookManager.ProcessUpdate(orderBookUpdate);
				return;
			}
			WooXTicker ticker = message as WooXTicker;
			if (ticker != null)
			{
				// Taken before TryUpdate so it tells whether this is the first ticker the
				// subscription has seen.
				bool isFirstTicker = subscription.LastTicker == null;
				if (subscription.TryUpdate(ticker))
				{
					this.TickerReceived?.Invoke(subscription.Symbol, ticker, subscription.LastOpenInterest, subscription.LastFundingRate, isFirstTicker);
				}
				return;
			}
			WooXPriceUpdate markPrice = message as WooXPriceUpdate;
			if (markPrice != null)
			{
				if (subscription.TryUpdate(markPrice))
				{
					this.MarkPriceReceived?.Invoke(subscription.Symbol, markPrice);
				}
				return;
			}
			WooXOpenInterest openInterest = message as WooXOpenInterest;
			if (openInterest != null)
			{
				// Open interest and funding rate raise no event of their own. They are stored and
				// reach listeners through the next TickerReceived.
				subscription.TryUpdate(openInterest);
				return;
			}
			WooXFundingRate fundingRate = message as WooXFundingRate;
			if (fundingRate != null)
			{
				subscription.TryUpdate(fundingRate);
			}
		}

		/// <summary>
		/// Wraps T in WooXRestResponse so callers get Result together with the error fields.
		/// </summary>
		protected WooXRestResponse<T> GetRestResponse<T>(string url, global::WooXConnector.WooXRateLimiter waiter, CancellationToken cancellationToken)
		{
			return this.SendGet<WooXRestResponse<T>>(url, waiter, cancellationToken);
		}

		protected T SendGet<T>(string url, global::WooXConnector.WooXRateLimiter waiter, CancellationToken cancellationToken) where T : WooXResponseBase, new()
		{
			return this.SendRequest<T>(delegate()
			{
				// With ResponseHeadersRead the call returns once the headers arrive, so the body
				// is streamed into the deserializer. The blocking .Result makes the whole REST
				// path synchronous.
				HttpResponseMessage result = this.httpClient.GetAsync(url, HttpCompletionOption.ResponseHeadersRead, cancellationToken)?.Result;
				return result;
			}, waiter, cancellationToken, true);
		}

		/// <summary>
		/// Waits on the rate limiter first, so waiting time is not counted in RoundTripTime. Then
		/// it sends, times only the send, and deserializes the body whatever the HTTP status. Any
		/// exception, including a null response dereference, is caught. After cancellation the
		/// caller gets a blank T. Otherwise the exception is logged and its full message goes into
		/// T.Message, so callers see errors only through the response object.
		/// </summary>
		protected T SendRequest<T>(Func<HttpResponseMessage> send, global::WooXConnector.WooXRateLimiter waiter, CancellationToken cancellationToken, bool measureRoundTrip = true) where T : WooXResponseBase, new()
		{
			T result;
			try
			{
				if (waiter != null)
				{
					waiter.Wait(cancellationToken);
				}
				Stopwatch stopwatch = measureRoundTrip ? Stopwatch.StartNew() : null;
				HttpResponseMessage httpResponse = send != null ? send() : null;
				if (stopwatch != null)
				{
					stopwatch.Stop();
					this.RoundTripTime = stopwatch.Elapsed;
				}
				using (Stream stream = httpResponse.Content.ReadAsStreamAsync().Result)
				{
					using (StreamReader streamReader = new StreamReader(stream))
					{
						using (JsonTextReader jsonTextReader = new JsonTextReader(streamReader))
						{
							result = this.serializer.Deserialize<T>(jsonTextReader);
						}
					}
				}
			}
			catch (Exception exception)
			{
				if (cancellationToken.IsCancellationRequested)
				{
					T t = Activator.CreateInstance<T>();
					result = t;
				}
				else
				{
					TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(exception, null, LoggingLevel.Error, this.settings.ConnectionName);
					T t = Activator.CreateInstance<T>();
					t.Message = exception.GetFullMessageRecursive();
					result = t;
				}
			}
			return result;
		}

		/// <summary>
		/// Requests pages 1, 2, 3 and so on until a page is null or empty, Meta is missing, or a
		/// page is shorter than RecordsPerPage. Example: with 5000 records per page, a first page
		/// of 5000 rows leads to page 2. If page 2 returns 1200 rows, loading stops with 6200 rows.
		/// Cancellation ends the loop between pages and returns what has been gathered so far.
		/// </summary>
		protected T[] LoadPages<T>(Func<int, WooXPagedResponse<T[]>> loadPage, CancellationToken cancellationToken)
		{
			int pageNumber = 1;
			bool hasMorePages = true;
			List<T> list = new List<T>();
			while (hasMorePages && !cancellationToken.IsCancellationRequested)
			{
				WooXPagedResponse<T[]> page = (loadPage != null) ? loadPage(pageNumber) : null;
				if (((page != null) ? page.Result : null) == null || page.Result.Length == 0)
				{
					break;
				}
				list.AddRange(page.Result);
				if (hasMorePages)
				{
					hasMorePages = (page.Meta != null && page.Result.Length == page.Meta.RecordsPerPage);
					pageNumber++;
				}
			}
			return list.ToArray();
		}

		/// <summary>
		/// Paging works like LoadPages, but rows are filtered to the range after from and up to and
		/// including to. The early stop treats rows as ordered by ascending time: once one row is
		/// past to, the rest of that page and all further pages are skipped.
		/// </summary>
		protected T[] LoadPagesInRange<T>(Func<int, WooXPagedResponse<T[]>> loadPage, DateTime from, DateTime to, CancellationToken cancellationToken) where T : WooXTimedItem
		{
			int pageNumber = 1;
			bool hasMorePages = true;
			List<T> list = new List<T>();
			while (hasMorePages && !cancellationToken.IsCancellationRequested)
			{
				WooXPagedResponse<T[]> page = (loadPage != null) ? loadPage(pageNumber) : null;
				if (((page != null) ? page.Result : null) == null || page.Result.Length == 0)
				{
					break;
				}
				foreach (T row in page.Result)
				{
					if (!(row.Time <= from))
					{
						if (row.Time > to)
						{
							// Rows past to end this page and the whole load, since clearing
							// hasMorePages also stops the outer loop.
							hasMorePages = false;
							break;
						}
						list.Add(row);
					}
				}
				if (hasMorePages)
				{
					hasMorePages = (page.Meta != null && page.Result.Length == page.Meta.RecordsPerPage);
					pageNumber++;
				}
			}
			return list.ToArray();
		}

		/// <summary>
		/// Sends a request over the stream connection with the given name and converts the reply.
		/// Any reply that is not a JSON container, including none at all, gives null.
		/// </summary>
		private WooXWsResponse<T> SendStreamRequest<T>(string connectionName, WooXWsRequest request, CancellationToken cancellationToken) where T : class
		{
			JContainer jcontainer = this.streamConnectionManager.SendRequest(new StreamConnectionKey(connectionName, null), request, cancellationToken) as JContainer;
			if (jcontainer == null)
			{
				return null;
			}
			return jcontainer.ToObject<WooXWsResponse<T>>();
		}

		/// <summary>
		/// Builds the stream name used as the key in subscriptionsByTopic and as
		/// StreamMetadata.Name, so subscribe, unsubscribe and message routing must all build it the
		/// same way.
		/// </summary>
		private static string CreateStreamName(string topic, WooXSymbol symbol)
		{
			return new StringBuilder().Append(symbol.SymbolId).Append(StringTable.TopicSeparator()).Append(topic).ToString();
		}

		/// <summary>
		/// A topic type is known only for stream names in the subscriptionsByTopic of a connected
		/// connector (the connectors of one address share its streams and the first one's adapter),
		/// so data for an unsubscribed stream parses to false.
		/// </summary>
		bool IWooXMarketTopicTypeParser.TryParse(string topic, out string topicType)
		{
			topicType = null;
			WooXSymbolSubscription subscription;
			// The first registered connector that holds the name and whose subscription recognizes
			// it wins. On false, topicType stays null.
			foreach (WooXConnector connector in WooXConnector.connectors.Keys)
			{
				if (connector.subscriptionsByTopic.TryGetValue(topic, out subscription) && subscription.TryParseTopicType(topic, out topicType))
					return true;
			}
			return false;
		}

		/// <summary>
		/// Asks for an order book snapshot over the stream connection named by the order book
		/// request type. The request id is the current UTC tick count as text. When there is no
		/// reply, both the result and error are null.
		/// </summary>
		public WooXOrderBook RequestOrderBook(WooXSymbol symbol, CancellationToken cancellationToken, out string error)
		{
			WooXWsRequest request = new WooXWsRequest();
			request.Id = TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.DateTimeUtcNow.Ticks.ToString();
			request.Event = StringTable.RequestEvent();
			request.Params = new Dictionary<string, object>
			{
				[StringTable.TypeParam()] = StringTable.OrderBookRequestType(),
				[StringTable.SymbolParam()] = symbol.SymbolId
			};
			WooXWsResponse<WooXOrderBook> response = this.SendStreamRequest<WooXOrderBook>(StringTable.OrderBookRequestType(), request, cancellationToken);
			error = response?.FormattedError;
			return response?.Result;
		}

		/// <summary>
		/// The connection name is not used. Each adapter gets the shared serializer settings and
		/// this connector as its topic-type parser.
		/// </summary>
		private IStreamConnectionAdapter CreateStreamAdapter(string connectionName)
		{
			return new WooXStreamConnectionAdapter(this.serializerSettings, this, null);
		}

		private readonly WooXConnectionSettings settings;
		protected readonly JsonSerializer serializer;
		protected readonly JsonSerializerSettings serializerSettings;
		private readonly WooXStreamListener streamListener;
		private readonly IStreamConnectionManager streamConnectionManager;
		private readonly HttpClient httpClient;
		/// <summary>
		/// Keyed by stream name. It routes incoming messages and topic lookups to a subscription,
		/// and several stream names can point to the same subscription.
		/// </summary>
		private readonly ConcurrentDictionary<string, WooXSymbolSubscription> subscriptionsByTopic;
		/// <summary>
		/// One entry per symbol with any main or inner stream. The entry owns the order book
		/// manager and the last quote, ticker, open interest and funding rate.
		/// </summary>
		private readonly ConcurrentDictionary<WooXSymbol, WooXSymbolSubscription> subscriptionsBySymbol;
		/// <summary>
		/// Holds every connector between Connect and Disconnect. It is static so that TryParse can
		/// resolve topics across all instances.
		/// </summary>
		private static readonly ConcurrentDictionary<WooXConnector, bool> connectors = new ConcurrentDictionary<WooXConnector, bool>();
		private bool isConnected;
		private TimeSpan roundTripTime;
		/// <summary>
		/// Comes from the WooXRateLimits singleton, so all connectors in the process share the same
		/// waiters and limits.
		/// </summary>
		protected global::WooXConnector.WooXRateLimits waiters;
	}
}
