using System;
using System.Collections;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Com.Lmax.Api.Account;
using Com.Lmax.Api.MarketData;
using Com.Lmax.Api.OrderBook;
using Com.Lmax.Api.Order;
using Com.Lmax.Api.Position;
using Com.Lmax.Api.Reject;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using Instrument = Com.Lmax.Api.OrderBook.Instrument;

namespace Com.Lmax.Api
{
	public partial class LmaxClient
	{
		/// <summary>
		/// Id компоненты в котором указан тип инструмента (валюта)
		/// </summary>
		internal const string CURRENCY = "CURRENCY";

		/// <summary>
		/// Id компоненты в котором указан тип инструмента (индекс)
		/// </summary>
		internal const string INDEX = "INDEX";

		/// <summary>
		/// Демо сервер
		/// </summary>
		internal static string LMAX_DEMO_URL = "https://web-order.london-demo.lmax.com/";

		/// <summary>
		/// Основной сервер
		/// </summary>
		internal static string LMAX_URL = "https://api.lmaxtrader.com";
		/// <summary>
		/// Таймаут для подключения
		/// </summary>
		private const int SLEEP_CONNECT_TIMEOUT = 100;
		/// <summary>
		/// Максимальное ожидание загрузки истории в сек.
		/// </summary>
		private const int MAX_CONNECT_TIMEOUT_SEC = 120;
		private long _counter = 1;

		// Данные истории по адресу источника. key - локальный путь адреса
		private readonly ConcurrentDictionary<string, List<string>> _dict;
		/// <summary>
		///  Сессия для обращения к LMAX.
		/// </summary>
		private Internal.Session m_ssnLmaxSession = null;
		/// <summary>
		///  Исходный текст ошибки, полученный от LMAX
		/// </summary>
		private string strLmaxConnectionError = string.Empty;
		/// <summary>
		/// FIX библиотека для торговли
		/// </summary>
		private LmaxFix m_FixTrade = null;
		/// <summary>
		/// FIX библиотека для рыночных данных
		/// </summary>
		private LmaxFix m_FixMarektData = null;
		private Action NewMessageSuccess;

		public PositionEventCache positionsCache;

		/// <summary>
		/// Тип соединения с LMAX
		/// </summary>
		public LmaxClientConnectionType connectionType;

		public ProductType ProductType;

		/// <summary>
		///  Запросы истории. key - номер запроса, который LMAX возвращает асинхронно вместе с данными.
		/// </summary>
		private readonly ConcurrentDictionary<string, LmaxGetHistoryResponce> _historyResponse;
		/// <summary>
		/// Флаг указывающий на получили ли мы уже первые "снепшоты" (информацию о всех позициях)
		/// </summary>
		internal bool IsFirstAccountEvent;
		/// <summary>
		/// Пакеты от LMAX для дальнейшей обработки, когда мы получим все "снепшоты"
		/// </summary>
		internal List<object> _packages;
		/// <summary>
		///  Информация с ошибками по заявкам
		/// </summary>
		private readonly Hashtable _orders;

		public Dictionary<string, Order.Order> FOrdersByInstructionID;
		public Dictionary<string, OrderStructure> FOrdersList;
		/// <summary>
		///  Инструмент (лот) по его названию
		/// </summary>
		private readonly Dictionary<string, Instrument> m_dctInstrumentNameById;
		/// <summary>
		///  Инструмент (лот) по его Id
		/// </summary>
		private readonly Dictionary<long, Instrument> m_dctInstrumentIdByName;
		/// <summary>
		/// Входящие сообщения
		/// </summary>
		private Action<object> Message;
		/// <summary>
		/// Обработчик изменения торгового состояния лота
		/// </summary>
		private Action<Instrument, OrderBookStatus> _onTradingStatusChanged;

		//связка между id ордера из лма и его статусом для получения статуса по id_орера (через execution)
		private readonly Dictionary<string, Execution> _executions;
		private Action _onPingSuccess;
		private Action _onPingFailed;
		internal event Action SessionDisconnected
		{
			add { NewMessageSuccess += value; }
			remove { NewMessageSuccess -= value; }
		}

		public LmaxClient()
		{
			this.m_dctInstrumentNameById = new Dictionary<string, Instrument>();
			this.m_dctInstrumentIdByName = new Dictionary<long, Instrument>();
			this._orders = new Hashtable();
			this.FOrdersList = new Dictionary<string, OrderStructure>();
			this.FOrdersByInstructionID = new Dictionary<string, Order.Order>();
			this._executions = new Dictionary<string, Execution>();
			this.positionsCache = new PositionEventCache();
			this._historyResponse = new ConcurrentDictionary<string, LmaxGetHistoryResponce>();
			this._packages = new List<object>();
			this.connectionType = LmaxClientConnectionType.NET_AND_FIX;
			this.ProductType = ProductType.CFD_LIVE;
			this._counter = 1;
			this.strLmaxConnectionError = string.Empty;
			this._dict = new ConcurrentDictionary<string, List<string>>();
		}

		/// <summary>
		/// Подключение LMAX
		/// </summary>
		/// <returns>true - подключено</returns>
		public bool Connect(
			string login, 
			string password, 
			LmaxClientConnectionType lmaxConnectionType, 
			ref string error, 
			bool isDemo,
			CancellationToken token)
		{
			try
			{
				connectionType = lmaxConnectionType;
				strLmaxConnectionError = string.Empty;

				if (connectionType == LmaxClientConnectionType.NET_AND_FIX)
				{
					// In NET_AND_FIX mode both FIX sessions must connect before the web API login
					// is tried; a failure of either aborts the connect without disposing the FIX
					// session already opened.
					m_FixTrade = new LmaxFix(LmaxFixClientType.Trade, login, password, isDemo);
					m_FixTrade.MessageFromServerComming(OnMessageFromFix);

					bool isConnect = m_FixTrade.Connect();
					if (!isConnect)
					{
						Core.Instance.Loggers.Log("Unable to connect to LMAX via fix protocol (trade)", LoggingLevel.Error);
						error = "Unable to connect to LMAX. Please check your login/password details.";
						return false;
					}

					m_FixMarektData = new LmaxFix(LmaxFixClientType.Market, login, password, isDemo);
					m_FixMarektData.MessageFromServerComming(OnMessageFromFix);

					isConnect = m_FixMarektData.Connect();
					if (!isConnect)
					{
						Core.Instance.Loggers.Log("Unable to connect to LMAX via fix protocol (market)", LoggingLevel.Error);
						error = "Unable to connect to LMAX. Please check your login/password details.";
						return false;
					}
				}

				// Подключаемся к LMAX
				Task.Factory.StartNew(() =>
				{
					string strURL = isDemo ? LMAX_DEMO_URL : LMAX_URL;
					var api = new LmaxApi(strURL);
					api.Login(
						new LoginRequest(login, password, ProductType.CFD_LIVE), 
						ConnectSuccessCallback,
						OnConnectFailureCallback);
				});

				DateTime dtStart = DateTime.Now;
				// Login runs on a pool task; the session counts as logged on only after
				// ConnectSuccessCallback stores it and Start runs. The loop polls every 100 ms and
				// gives up after 100 s, on cancellation, or on a failure text from
				// OnConnectFailureCallback.
				while (!IsLoggedOn())
				{
					Thread.Sleep(SLEEP_CONNECT_TIMEOUT);
					if (token.IsCancellationRequested)
					{
						error = "Connect to LMAX was aborted \"";
						Disconnect();
						return false;
					}

					if (!string.IsNullOrEmpty(strLmaxConnectionError))
					{
						error = strLmaxConnectionError;
						Disconnect();
						return false;
					}

					if ((DateTime.Now - dtStart).TotalSeconds > 100)
					{
						error = "Unable to connect to LMAX. Connection timeout.";
						Disconnect();
						return false;

					}
				}

				return true;
			}
			catch (Exception ex)
			{
				Core.Instance.Loggers.Log(ex, "", LoggingLevel.Error);
				error = ex.Message;
				return false;
			}
		}

		/// <summary>
		/// Отключение LMAX
		/// </summary>
		public void Disconnect()
		{
			try
			{
				if (m_ssnLmaxSession != null)
				{
					// Logout is sent before the handlers are detached, so events raised during
					// logout can still reach this client.
					m_ssnLmaxSession.Logout(HandleSubscribeSuccess, HandleSubscribeFailure);
					m_ssnLmaxSession.Stop();

					m_ssnLmaxSession.HistoricMarketDataReceived -= ImportGroupedHistoryData;
					m_ssnLmaxSession.MarketDataChanged -= OnOrderBookEvent;
					m_ssnLmaxSession.AccountStateUpdated -= OnAccountState;
					m_ssnLmaxSession.EventStreamSessionDisconnected -= OnEventStreamDisconnected;
					m_ssnLmaxSession.InstructionRejected -= OnInstructionRejected;
					m_ssnLmaxSession.OrderChanged -= OnOrderChanged;
					m_ssnLmaxSession.OrderExecuted -= OnOrderExecuted;
					m_ssnLmaxSession.PositionChanged -= OnPositionChanged;
					m_ssnLmaxSession.OrderBookStatusChanged -= OnOrderBookStatusChanged;

					m_ssnLmaxSession = null;
				}

				// The FIX sessions are disposed on a pool task, so they can still be open when
				// this returns.
				Task.Factory.StartNew(Dispose);
			}
			catch (Exception ex)
			{
				Core.Instance.Loggers.Log(ex, "", LoggingLevel.Error);
			}
		}

		/// <summary>
		/// Проверка, подключен ли LMAX
		/// </summary>
		/// <returns>true - подключен</returns>
		public bool IsLoggedOn()
		{
			return m_ssnLmaxSession != null && m_ssnLmaxSession.IsRunning;
		}

		/// <summary>
		/// Подключение удачно
		/// </summary>
		/// <param name="iSession"></param>
		public void ConnectSuccessCallback(ISession iSession)
		{
			if (iSession is Internal.Session)
			{
				this.m_ssnLmaxSession = (Internal.Session)iSession;
				// The historic data subscription is sent before the handlers are attached and
				// before Start, which is where events begin to arrive.
				Subscribe();

				m_ssnLmaxSession.HistoricMarketDataReceived += ImportGroupedHistoryData;
				m_ssnLmaxSession.MarketDataChanged += OnOrderBookEvent;
				m_ssnLmaxSession.AccountStateUpdated += OnAccountState;
				m_ssnLmaxSession.EventStreamSessionDisconnected += OnEventStreamDisconnected;
				m_ssnLmaxSession.InstructionRejected += OnInstructionRejected;

				m_ssnLmaxSession.OrderChanged += OnOrderChanged;
				m_ssnLmaxSession.OrderExecuted += OnOrderExecuted;
				m_ssnLmaxSession.PositionChanged += OnPositionChanged;
				m_ssnLmaxSession.OrderBookStatusChanged += OnOrderBookStatusChanged;

				m_ssnLmaxSession.Start(); //we recieve some events here, that is why we call session Start function.
			}
		}

		private void OnEventStreamDisconnected()
		{
			NewMessageSuccess?.Invoke();
		}

		/// <summary>
		/// Ошибка при подключении
		/// </summary>
		/// <param name="failureResponse"></param>
		public void OnConnectFailureCallback(FailureResponse failureResponse)
		{
			if (failureResponse != null)
			{
				//e.g. this can happen if the server doesn't like the password we sent!
				//you should check the cause (inspect failureResponse) and probably don't retry.
				this.strLmaxConnectionError = FormatFailureResponse(failureResponse);
			}
		}

		private static string FormatFailureResponse(FailureResponse response)
		{
			if (response.IsSystemFailure)
			{
				Exception exception = response.Exception;
				if (exception != null)
				{
					if (exception is WebException webException)
					{
						// Only an HTTP 403 gets its own message; any other system failure carrying
						// an exception gets the generic text.
						if (webException.Response is HttpWebResponse resp && resp.StatusCode == HttpStatusCode.Forbidden)
						{
							if (resp.StatusCode == HttpStatusCode.Forbidden)
							{
								return "Request was blocked by the security rules!";
							}
						}
					}
					return "An unknown error occurred. Please contact your account manager for further information.\r\n";
				}
				// The format string has no placeholders, so the message and description are not
				// included in the text.
				return string.Format("An unknown error occurred. Please contact your account manager for further information.\r\n", response.Message, response.Description);
			}
			// This is the most common failure case. The failureResponse will have contain a FailureType of Rejection, Standard or Custom
			// Rejection and Custom FailureTypes may have a specific ErrorCode associated with them
			if (response.Message == "INVALID_CREDENTIALS" || response.Description == "Credentials supplied are not valid.")
			{
				return "Incorrect username/password";
			}

			return string.Format("{0}. {1}.\r\n", response.Message, response.Description);
		}

		/// <summary>
		/// Идентификатор лота с данным названием
		/// </summary>
		/// <param name="symbol">название лота</param>
		/// <returns>id лота</returns>
		internal long GetInstrumentID(string symbol)
		{
			if (this.m_dctInstrumentNameById.TryGetValue(symbol, out Instrument instrument))
				return instrument.Id;
			return -1;
		}

		/// <summary>
		/// Лот с данным Id
		/// </summary>
		/// <param name="instrumentId">id лота</param>
		/// <returns>описатель лота или null, если его нет</returns>
		internal Instrument GetInstrument(long instrumentId)
		{
			if (this.m_dctInstrumentIdByName.TryGetValue(instrumentId, out Instrument instrument))
				return instrument;
			return null;
		}

		/// <summary>
		/// Лот с данным названием
		/// </summary>
		/// <param name="key">название лота</param>
		/// <returns>описатель лота или null, если его нет</returns>
		internal Instrument GetInstrument(string key)
		{
			if (this.m_dctInstrumentNameById.ContainsKey(key))
				return this.m_dctInstrumentNameById[key];
			return null;
		}

		/// <summary>
		/// Получить список описателей лотов
		/// </summary>
		/// <returns></returns>
		internal List<Instrument> GetInstruments()
		{
			List<Instrument> newInstruments = new List<Instrument>();
			try
			{
				bool got_all_instruments = false;
				OnFailure failure_callback = delegate (FailureResponse failureResponse) { got_all_instruments = true; };
				ExitWaitDelegate exit_wait = new ExitWaitDelegate(() => got_all_instruments);

				OnSearchResponse search_callback = null;
				// Each page of results that reports reachedEnd with items triggers a new search
				// starting from the last instrument id; a page without that flag or with no items
				// ends the paging.
				search_callback = delegate (List<Instrument> instruments, bool reachedEnd)
				{
					lock (newInstruments)
						newInstruments.AddRange(instruments);
					if (reachedEnd && instruments.Count > 0)
					{
						Instrument lastInstrument = instruments[instruments.Count - 1];
						m_ssnLmaxSession.SearchInstruments(
							new SearchRequest(SearchRequest.All, lastInstrument.Id),
							search_callback,
							failure_callback);
					}
					else
					{
						got_all_instruments = true;
					}
				};

				m_ssnLmaxSession.SearchInstruments(new SearchRequest(SearchRequest.All), search_callback, failure_callback);
				// Polls every 200 ms for at most MAX_CONNECT_TIMEOUT_SEC; pages that arrive later
				// still append to newInstruments from the callback but are not used below.
				LmaxClient.WaitForExit(200, MAX_CONNECT_TIMEOUT_SEC * 1000, exit_wait);
			}
			catch (Exception ex)
			{
				Core.Instance.Loggers.Log(ex, "", LoggingLevel.Error);
			}

			// The maps are rebuilt from whatever was collected even if the search failed, which
			// leaves them empty in that case.
			m_dctInstrumentNameById.Clear();
			m_dctInstrumentIdByName.Clear();

			List<Instrument> loadedInstruments;
			lock (newInstruments)
				loadedInstruments = new List<Instrument>(newInstruments);

			foreach (Instrument instrument in loadedInstruments)
			{
				// The lookup key is upper-case, so callers of GetInstrument(string) and
				// GetInstrumentID must pass upper-case symbols.
				this.m_dctInstrumentNameById[instrument.Name.ToUpper()] = instrument;
				// Both the upper-cased name and the upper-cased underlying symbol map to the
				// instrument; when two instruments share a key, the last one seen wins.
				this.m_dctInstrumentNameById[instrument.Underlying.Symbol.ToUpper()] = instrument;
				this.m_dctInstrumentIdByName[instrument.Id] = instrument;
			}

			return loadedInstruments;
		}

		/// <summary>
		/// Подписка на рыночные данные
		/// </summary>
		private void Subscribe()
		{
			try
			{
				m_ssnLmaxSession.Subscribe(new HistoricMarketDataSubscriptionRequest(),
					HandleSubscribeSuccess,
					HandleSubscribeFailure);
			}
			catch (Exception ex)
			{
				Core.Instance.Loggers.Log(ex, "", LoggingLevel.Error);
			}
		}

		internal bool Subscribe(long instrumentID)
		{
			if (m_ssnLmaxSession == null) return false;
			try
			{
				m_ssnLmaxSession.Subscribe(new OrderBookSubscriptionRequest(instrumentID),
					HandleSubscribeSuccess,
					HandleSubscribeFailure);
				return true;
			}
			catch (Exception ex)
			{
				Core.Instance.Loggers.Log(ex, "", LoggingLevel.Error);
				return false;
			}
		}

		/// <summary>
		/// Подписка на торговое состояние лота
		/// </summary>
		/// <param name="instrumentId">лот, на котормый подписываемся</param>
		/// <returns>false - если подписка не удалась и true - если удалась</returns>
		internal bool SubscribeOnTradingStatus(long instrumentId)
		{
			if (m_ssnLmaxSession == null) return false;
			try
			{
				m_ssnLmaxSession.Subscribe(new OrderBookStatusSubscriptionRequest(instrumentId),
					HandleSubscribeSuccess,
					HandleSubscribeFailure);
				return true;
			}
			catch (Exception ex)
			{
				Core.Instance.Loggers.Log(ex, "", LoggingLevel.Error);
				return false;
			}
		}

		public event Action<object> NewMessage
		{
			add { this.Message += value; }
			remove { this.Message -= value; }
		}

		private void ReceiveMarketInfo(object obj)
		{
			Message?.Invoke(obj);
		}

		/// <summary>
		/// Событие изменения рыночных данных
		/// </summary>
		/// <param name="orderBookEvent">данные с рынка</param>
		private void OnOrderBookEvent(OrderBookEvent orderBookEvent)
		{
			ReceiveMarketInfo(orderBookEvent);
		}

		/// <summary>
		/// Получение истории (свечек)
		/// </summary>
		/// <param name="historyParams">параметры истории</param>
		/// <returns>Список свечек</returns>
		public List<IHistoryItem> HistoryBarDataRequest(HistoryRequestParameters historyParams)
		{
			var historyItems = new List<IHistoryItem>();
			if (!IsLoggedOn())
				return historyItems;

			if (!(historyParams.Aggregation is HistoryAggregationTime timeAggregation)) // исключаем периоды тиков
				return historyItems;

			try
			{
				// The counter doubles as the request id; LMAX returns it with the data, and
				// Interlocked keeps ids unique across threads.
				long nextCounter = Interlocked.Increment(ref this._counter);
				string strCounter = nextCounter.ToString();

				// Подготовка к получению истории
				if (!long.TryParse(historyParams.SymbolId, out long instrumentID))
				{
					Core.Instance.Loggers.Log("Unable to get history. Wrong instrumentID", LoggingLevel.Error);
					return historyItems;
				}

				_historyResponse[strCounter] = new LmaxGetHistoryResponce()
				{
					periodRequest = timeAggregation.Period,
					Interval = historyParams.Interval,
					_cancellationToken = historyParams.CancellationToken,
				};

				Resolution resolution;
				// Only minute and day bases map to an LMAX resolution; any other period throws and
				// is logged, and an empty list is returned.
				switch (timeAggregation.Period.BasePeriod)
				{
					case BasePeriod.Minute:
						resolution = Resolution.MINUTE;
						break;
					case BasePeriod.Day:
						resolution = Resolution.DAY;
						break;
					default:
						throw new Exception("Unknown period for history");
				}

				Option option;
				switch (timeAggregation.HistoryType)
				{
					case HistoryType.Bid:
						option = Option.BID;
						break;
					case HistoryType.Ask:
						option = Option.OFFER;
						break;
					default:
						throw new Exception("Unknown history type");
				}

				m_ssnLmaxSession.RequestHistoricMarketData(
					new AggregateHistoricMarketDataRequest(
					System.Convert.ToInt64(strCounter),
					instrumentID,
					historyParams.FromTime,
					historyParams.ToTime,
					resolution,
					Format.CSV,
					option),
					HandleSubscribeSuccess,
					HandleSubscribeFailure);

				LmaxGetHistoryResponce historyResponse = GetHistory(historyParams.SymbolId, historyParams, strCounter, instrumentID);
				if (historyResponse == null) return historyItems;
				if (historyResponse.History != null)
				{
					historyItems = historyResponse.History;
				}
			}
			catch (ThreadAbortException)
			{ 
			} 
			catch (Exception ex)
			{
				Core.Instance.Loggers.Log(ex, "", LoggingLevel.Error);
			}

			return historyItems;
		}

		/// <summary>
		/// Запрос истории тиков
		/// </summary>
		/// <param name="historyParams">параметры запрос</param>
		/// <returns>список тиков</returns>
		public List<IHistoryItem> HistoryTickDataRequest(HistoryRequestParameters historyParams)
		{
			var historyItems = new List<IHistoryItem>();
			if (!IsLoggedOn())
				return historyItems;

			try
			{
				long nextCounter = Interlocked.Increment(ref this._counter);
				string strCounter = nextCounter.ToString();

				// Подготовка к получению истории
				if (!long.TryParse(historyParams.SymbolId, out long instrumentID))
				{
					Core.Instance.Loggers.Log("Unable to get history. Wrong instrumentID", LoggingLevel.Error);
					return historyItems;
				}

				_historyResponse[strCounter] = new LmaxGetHistoryResponce()
				{
					periodRequest = Period.TICK1,
					Interval = historyParams.Interval,
					_cancellationToken = historyParams.CancellationToken,
				};

				m_ssnLmaxSession.RequestHistoricMarketData(
					new TopOfBookHistoricMarketDataRequest(
					System.Convert.ToInt64(strCounter),
					instrumentID,
					historyParams.FromTime,
					historyParams.ToTime,
					Format.CSV),
					HandleSubscribeSuccess,
					HandleSubscribeFailure);

				LmaxGetHistoryResponce historyResponse = GetHistory(historyParams.SymbolId, historyParams, strCounter, instrumentID);
				if (historyResponse == null) return historyItems;
				if (historyResponse.History != null)
				{
					historyItems = historyResponse.History;
				}
			}
			catch (ThreadAbortException)
			{
			}
			catch (Exception ex)
			{
				Core.Instance.Loggers.Log(ex, "", LoggingLevel.Error);
			}

			return historyItems;
		}

		/// <summary>
		/// Ожидание получения истории
		/// </summary>
		/// <param name="instrumentID">id инструмента</param>
		/// <param name="historyParams">параметры истории</param>
		/// <param name="strCounter">номер запроса</param>
		/// <param name="requestedInstrumentID"></param>
		/// <returns>Ответ с историей</returns>
		private LmaxGetHistoryResponce GetHistory(string instrumentID, HistoryRequestParameters historyParams, string strCounter, long requestedInstrumentID)
		{
			LmaxGetHistoryResponce lmaxGetHistoryResponce = null;
			DateTime now = DateTime.Now;
			const int maxGetHistoryTimeout = 600; // ждем ответа 10 мин

			// Waits up to 600 s in 200 ms steps; the request entry is removed only on success, so
			// on timeout, logout or cancellation it stays in _historyResponse.
			while ((DateTime.Now - now).TotalSeconds <= maxGetHistoryTimeout)
			{
				try
				{
					if (!IsLoggedOn())
						return lmaxGetHistoryResponce;
					if (historyParams.CancellationToken.IsCancellationRequested)
						return lmaxGetHistoryResponce;
					Thread.Sleep(200);
				}
				catch (Exception ex)
				{
					Core.Instance.Loggers.Log(ex, "", LoggingLevel.Error);
				}

				if (_historyResponse.ContainsKey(strCounter) && _historyResponse[strCounter].LoadingFinish)
				{
					_historyResponse.TryRemove(strCounter, out var historyResponse); // удаляем из словаря 
					lmaxGetHistoryResponce = historyResponse;
					return lmaxGetHistoryResponce;
				}
			}

			Core.Instance.Loggers.Log($"Unable to get history {instrumentID} {requestedInstrumentID}", LoggingLevel.Warning);
			return lmaxGetHistoryResponce;
		}

		

		/// <summary>
		/// Уведомение об удачной подписке
		/// </summary>
		private void HandleSubscribeSuccess() { }

		/// <summary>
		/// Ошибка при подписке
		/// </summary>
		/// <param name="response">сообщение об ошибке</param>
		private void HandleSubscribeFailure(FailureResponse response)
		{
			// Failures caused by thread aborts are not logged.
			if (!(response.Exception is ThreadAbortException))
				Core.Instance.Loggers.Log(FormatFailureResponse(response), LoggingLevel.Error);
		}

		/// <summary>
		/// Получение истории для стренгов
		/// </summary>
		/// <param name="strCounter">id истории</param>
		/// <param name="urls">ссылки с информацией по истории</param>
		private void ImportGroupedHistoryData(string strCounter, List<Uri> urls)
		{
			Task.Factory.StartNew(() =>
			{
				try
				{
					if (!IsLoggedOn())
						return;

					// Only responses registered by HistoryBarDataRequest or HistoryTickDataRequest
					// are served; data for an unknown request id is ignored.
					if (!this._historyResponse.TryGetValue(strCounter, out LmaxGetHistoryResponce _historyRespond))
						return;

					List<IHistoryItem> historyList = new List<IHistoryItem>();
					List<Uri> removeUrls = new List<Uri>();
					DateTime now = DateTime.Now;
					// The loop ends when every URL has been read, when the request is cancelled,
					// or after MAX_CONNECT_TIMEOUT_SEC (120 s); whatever was collected by then is
					// published.
					while (true) // больше не просим истории. список тех, кто нам отправил историю
					{
						for(int i=0; i< urls.Count; i++)
						{
							if (_historyRespond._cancellationToken.IsCancellationRequested) 
								break;

							Uri uri = urls[i];
							// OpenUri delivers the file to OnHistoricMarketData1, which stores the
							// lines in _dict under the URI's local path; the TryRemove below picks
							// them up, on this pass or a later one.
							this.m_ssnLmaxSession.OpenUri(
							uri,
							OnHistoricMarketData1,
							OnRequestHistoryFailure);
							// A URL is dropped from the pending list only once its data has been
							// stored, so a download that has not finished is retried on the next
							// pass, every 200 ms.
							if (this._dict.TryRemove(uri.LocalPath, out List<string> record))
							{
								if (record != null && record.Count > 0)
								{
									if(_historyRespond.periodRequest.BasePeriod != BasePeriod.Tick)
										historyList.AddRange(GetBarHistory(record, _historyRespond.Interval));
									else
										historyList.AddRange(GetTickHistory(record, _historyRespond.Interval));
								}
								removeUrls.Add(uri);
							}
						}

						if (_historyRespond._cancellationToken.IsCancellationRequested)
							break;

						foreach (Uri uri in removeUrls)
						{
							urls.Remove(uri);
						}

						if (urls.Count == 0) 
							break; // уже получили все / разорвано соединение / вышли из программы
						if ((DateTime.Now - now).TotalSeconds > MAX_CONNECT_TIMEOUT_SEC) 
							break; //плохо отдает исторю. данных не получилось

						Thread.Sleep(200);
					}

					// History must be set before LoadingFinish, because GetHistory takes the
					// response as soon as it sees the flag.
					_historyRespond.History = historyList;
					_historyRespond.LoadingFinish = true;
				}
				catch (Exception exception3)
				{
					Core.Instance.Loggers.Log(exception3, "", LoggingLevel.Error);
				}
			});
		}

		private void OnRequestHistoryFailure(FailureResponse failureResponse)
		{
			Core.Instance.Loggers.Log(FormatFailureResponse(failureResponse), LoggingLevel.Error);
		}

		/// <summary>
		/// Получение данных по истории с сервера
		/// </summary>
		/// <param name="uri">адрес источника данных</param>
		/// <param name="br">данные</param>
		private void OnHistoricMarketData1(Uri uri, BinaryReader br)
		{
			var buf = new List<string>();
			try
			{
				using (var stream = new GZipStream(br.BaseStream, CompressionMode.Decompress))
				{
					const int bufferSize = 1024 * 1024;
					byte[] uriStreamBuffer = new byte[bufferSize];
					int count = stream.Read(uriStreamBuffer, 0, bufferSize);
					string str = string.Empty;
					// The stream is read in 1 MB chunks; the text after the last newline is
					// carried into the next chunk so a line split across chunks is joined. For
					// example, chunks "a,1\nb," and "2\n" give "a,1" and "b,2", plus a trailing
					// empty entry.
					while (count > 0)
					{
						str += Encoding.UTF8.GetString(uriStreamBuffer, 0, count);
						if (!string.IsNullOrEmpty(str))
						{
							List<string> bufferDataList = new List<string>(str.Split('\n'));
							if (bufferDataList.Count > 0)
							{
								str = bufferDataList.Last();
								bufferDataList.RemoveAt(bufferDataList.Count - 1);
								buf.AddRange(bufferDataList);
							}
						}
						count = stream.Read(uriStreamBuffer, 0, bufferSize);
					}
					buf.Add(str);
				}
			}
			catch (Exception ex) // файл не в том формате пришел
			{
				Core.Instance.Loggers.Log(ex, "", LoggingLevel.Error);
			}

			// The entry is stored even when decompression failed, so the download is still marked
			// done, with whatever lines were read.
			_dict[uri.LocalPath] = buf;
		}

		/// <summary>
		/// Получение баров из истории
		/// </summary>
		/// <param name="buf">Данные по истории</param>
		/// <param name="interval">Интервал</param>
		/// <returns>Список баров</returns>
		private static List<HistoryItemBar> GetBarHistory(List<string> buf, Interval<DateTime> interval)
		{
			var historyList = new List<HistoryItemBar>();
			try
			{
				// Row 0 is skipped as the CSV header. A row with fewer than 11 fields ends the
				// whole parse rather than skipping that row.
				for (int index = 1; index < buf.Count; ++index)
				{
					try
					{
						string[] fields = buf[index].Split(',');
						if (fields.Length < 11)
							break;
						var timestamp = LmaxHelper.FormatDouble(fields[0]);
						// A zero timestamp or a zero price marks the row as unusable, and it is
						// skipped.
						if (timestamp == 0)
							continue;
						long ticksAM = LmaxHelper.ConvertTimestampToTicks((long)timestamp);
						if (ticksAM < interval.From.Ticks)
							continue;
						if (ticksAM > interval.To.Ticks)
							continue;
						var open = LmaxHelper.FormatDouble(fields[1]);
						if (open == 0)
							continue;
						var high = LmaxHelper.FormatDouble(fields[2]);
						if (high == 0)
							continue;
						var low = LmaxHelper.FormatDouble(fields[3]);
						if (low == 0)
							continue;
						var close = LmaxHelper.FormatDouble(fields[4]);
						if (close == 0)
							continue;
					
						historyList.Add(new HistoryItemBar
						{
							TicksLeft = ticksAM,
							Open = open,
							High = high,
							Low = low,
							Close = close,
							Volume = 0
						});
					}
					catch (Exception exception3)
					{
						Core.Instance.Loggers.Log(exception3, "", LoggingLevel.Error);
					}
				}

				return historyList;
			}
			catch (Exception ex)
			{
				Core.Instance.Loggers.Log(ex, "", LoggingLevel.Error);
			}

			return historyList;
		}

		/// <summary>
		/// Получение тиков из истории
		/// </summary>
		/// <param name="buf">Данные</param>
		/// <param name="interval">Интервал</param>
		/// <returns>Список тиков</returns>
		private static List<HistoryItemTick> GetTickHistory(List<string> buf, Interval<DateTime> interval)
		{
			var historyList = new List<HistoryItemTick>();
			try
			{
				for (int index = 0; index < buf.Count; ++index)
				{
					if (index != 0)
					{
						try
						{
							string[] fields = buf[index].Split(',');
							if (fields.Length < 5)
								break;
							// Columns 1 and 3 are taken as bid and ask; a row with an empty column
							// 1, 2 or 3 is skipped.
							if (fields[1] == string.Empty || fields[2] == string.Empty || fields[3] == string.Empty)
								continue;
							var timestamp = LmaxHelper.FormatDouble(fields[0]);
							if (timestamp == 0)
								continue;
							long ticks = LmaxHelper.ConvertTimestampToTicks((long)timestamp);
							if (ticks < interval.From.Ticks)
								continue;
							if (ticks > interval.To.Ticks)
								continue;

							double dblBid = LmaxHelper.FormatDouble(fields[1]);
							if (dblBid == 0) continue;
							double dblAsk = LmaxHelper.FormatDouble(fields[3]);
							if (dblAsk == 0) continue;

							var item = new HistoryItemTick
							{
								TicksLeft = ticks,
								Bid = dblBid,
								BidSize = 0,
								Ask = dblAsk,
								AskSize = 0
							};
							var last = historyList.LastOrDefault();
							if (last != null)
							{
								// Ticks with equal or earlier timestamps are pushed forward by one
								// tick, so the times strictly increase. For example, 100, 100, 99
								// becomes 100, 101, 102.
								if (last.TicksLeft >= item.TicksLeft)
									item.TicksLeft = last.TicksLeft + 1;
							}

							historyList.Add(item);
						}
						catch (Exception exception3)
						{
							Core.Instance.Loggers.Log(exception3, "", LoggingLevel.Error);
						}
					}
				}

				return historyList;
			}
			catch (Exception ex)
			{
				Core.Instance.Loggers.Log(ex, "", LoggingLevel.Error);
			}

			return historyList;
		}

		/// <summary>
		/// Детали счета
		/// </summary>
		/// <returns>Детали счета</returns>
		internal AccountDetails GetBalance()
		{
			return m_ssnLmaxSession?.AccountDetails;
		}

		/// <summary>
		/// Обработка событий с аккаунта
		/// </summary>
		/// <param name="resp"></param>
		private void OnAccountState(AccountStateEvent resp)
		{
			ReceiveMarketInfo(resp);
		}

		/// <summary>
		/// Запрос состояния счета и подписка на его изменения
		/// </summary>
		internal void CheckAccountStateRequest()
		{
			try
			{
				m_ssnLmaxSession.RequestAccountState(new AccountStateRequest(),
					HandleSubscribeSuccess,
					HandleSubscribeFailure);

				m_ssnLmaxSession.Subscribe(new AccountSubscriptionRequest(),
					HandleSubscribeSuccess,
					HandleSubscribeFailure);
			}
			catch (Exception ex)
			{
				Core.Instance.Loggers.Log(ex, "", LoggingLevel.Error);
			}
		}

		private void OnInstructionRejected(InstructionRejectedEvent response)
		{
			try
			{
				_orders[response.InstructionId] = response.Reason;
			}
			catch (Exception exception)
			{
				Core.Instance.Loggers.Log(exception, "", LoggingLevel.Error);
			}
		}

		public event Action<Instrument, OrderBookStatus> TradingStatusChanged
		{
			add { this._onTradingStatusChanged += value; }
			remove { this._onTradingStatusChanged -= value; }
		}

		/// <summary>
		/// Обработка события о изменении торгового состояния
		/// </summary>
		/// <param name="evnt"></param>
		private void OnOrderBookStatusChanged(OrderBookStatusEvent evnt)
		{
			try
			{
				Instrument instrument = GetInstrument(evnt.InstrumentId);
				OrderBookStatus status = evnt.Status;
				_onTradingStatusChanged?.Invoke(instrument, status);
			}
			catch (Exception exception)
			{
				Core.Instance.Loggers.Log(exception, "", LoggingLevel.Error);
			}
		}

		private void OnPositionChanged(PositionEvent positionEvent)
		{
			positionsCache.ProcessPositions(positionEvent);
			// Until the first snapshot of positions has arrived, events are queued in _packages
			// instead of being raised; whoever sets IsFirstAccountEvent must replay that queue.
			if (IsFirstAccountEvent)
			{
				ReceiveMarketInfo(positionEvent);
			}
			else
			{
				_packages.Add(positionEvent);
			}
		}

		/// <summary>
		/// Информация об исполнении (частом исполнении ордера)
		/// </summary>
		/// <param name="orderId">id заявки</param>
		/// <returns></returns>
		internal Execution GetTmpExecutionInfo(string orderId)
		{
			Execution byOrderId;
			this._executions.TryGetValue(orderId, out byOrderId);
			return byOrderId;
		}

		private void OnOrderExecuted(Execution resp)
		{
			if (resp != null && resp.Order != null)
				_executions[resp.Order.OrderId] = resp;
			ReceiveMarketInfo(resp);
		}
		/// <summary>
		/// Обновление статус ордера
		/// </summary>
		/// <param name="resp"></param>
		private void OnOrderChanged(Order.Order resp)
		{
			try
			{
				// _orders holds either this Order or a rejection string per instruction id;
				// PlaceOrder tells the two apart by type.
				_orders[resp.InstructionId] = resp;
				OrderChangedEventsArg arg = new OrderChangedEventsArg(resp);
				// The first event for an order id creates its structure and is reported as New;
				// later events update the stored structure.
				if (FOrdersList.TryGetValue(resp.OrderId, out OrderStructure ord))
				{
					FOrdersList[resp.OrderId].ProcessOrder(resp);
				}
				else
				{
					FOrdersList[resp.OrderId] = new OrderStructure(resp);
					arg.Status = OrderStatus.New;
				}
				// The key joins instrument id and instruction id with "<=>";
				// GetOrderStatusByInstructionId expects the same joined form.
				FOrdersByInstructionID[resp.InstrumentId + "<=>" + resp.InstructionId] = resp;

				if (IsFirstAccountEvent)
				{
					ReceiveMarketInfo(arg);
				}
				else
				{
					_packages.Add(arg);
				}
			}
			catch (Exception exception)
			{
				Core.Instance.Loggers.Log(exception, "", LoggingLevel.Error);
			}
		}

		internal object GetOrderStatus(string instructionId)
		{
			return this._orders[instructionId];
		}

		public Order.Order GetOrderByOrderId(String boundToId)
		{
			if(FOrdersList.TryGetValue(boundToId, out OrderStructure ord))
				return ord.OriginalOrder;
			return null;
		}
		public Order.Order GetLatestOrderByOrderId(String boundToId)
		{
			if (FOrdersList.TryGetValue(boundToId, out OrderStructure ord))
				return ord.LatestOrder;
			return null;
		}

		/// <summary>
		/// Отправка ордера
		/// </summary>
		/// <param name="orderSpecification">Описание ордера</param>
		/// <param name="error">Текст ошибки</param>
		/// <returns>Id ордера</returns>
		internal bool PlaceOrder(OrderSpecification orderSpecification, out String error)
		{
			bool isCompleted = false;
			string lastError = string.Empty;

			OnInstructionResponse instructionCallback = delegate (string res) { isCompleted = true; };
			OnFailure failureCallback = delegate (FailureResponse failureResponse)
			{
				lastError = FormatFailureResponse(failureResponse);
				isCompleted = true;
			};

			var exit_wait = new ExitWaitDelegate(() =>
			{
				return isCompleted;
			});

			// The slot is set to null first so the later wait can tell "no answer yet" (null) from
			// an Order stored by OnOrderChanged or a reason string stored by
			// OnInstructionRejected, both keyed by the same instruction id.
			this._orders[orderSpecification.InstructionId] = null; //Instruction ID is a client generated unique ID
																   //that can be used to correlate the request with future events related to it - in this case the OrderCreatedEvent.

			try
			{

				if (orderSpecification is LimitOrderSpecification limitOrder)
					m_ssnLmaxSession.PlaceLimitOrder(limitOrder, instructionCallback, failureCallback);

				if (orderSpecification is MarketOrderSpecification marketOrder)
					m_ssnLmaxSession.PlaceMarketOrder(marketOrder, instructionCallback, failureCallback);

				if (orderSpecification is StopOrderSpecification stopOrder)
					m_ssnLmaxSession.PlaceStopOrder(stopOrder, instructionCallback, failureCallback);
			}
			catch (Exception ex)
			{
				Core.Instance.Loggers.Log(ex, "", LoggingLevel.Error);
				error = ex.Message;
				return false;
			}

			// WaitForExit takes (sleep, timeout), so this polls every 10 ms for at most
			// 1000 ms for the instruction to be accepted or failed, as the cancel, amend and
			// close paths do.
			LmaxClient.WaitForExit(10, 1000, exit_wait);
			if (!isCompleted)
			{
				error = "Unable to initiate order placing process. Please try later";
				return false;
			}

			if (!string.IsNullOrEmpty(lastError))
			{
				error = lastError;
				return false;
			}

			// The second wait gives the order event or the rejection up to 2000 ms to arrive after
			// the instruction itself was accepted.
			var timeout_exit_wait = new ExitWaitDelegate(() =>
			{
				return _orders[orderSpecification.InstructionId] != null;
			});
			LmaxClient.WaitForExit(10, 2000, timeout_exit_wait);

			// On success the out parameter carries the broker order id, not an error text; callers
			// must read it that way when the method returns true.
			Order.Order order = _orders[orderSpecification.InstructionId] as Order.Order;
			if (order != null)
			{
				error = order.OrderId;
				return true;
			}

			// A string in the slot can only come from OnInstructionRejected, so it is the
			// rejection reason.
			string orderRejection = _orders[orderSpecification.InstructionId] as string;
			lastError = orderRejection;
			if (orderRejection != null)
			{
				error = lastError;
				return false;
			}
			error = "Unable to initiate order placing process. Please try later";
			return false;
		}

		/// <summary>
		/// Отменить ордер
		/// </summary>
		/// <param name="cancelOrderRequest">запрос на отмену</param>
		/// <param name="instructionId">id ордера</param>
		/// <param name="error">данные об ошибки</param>
		/// <returns>true - удалось отменить / false - иначе</returns>
		internal bool CancelOrder(CancelOrderRequest cancelOrderRequest, string instructionId, out String error)
		{
			bool isCompleted = false;
			string lastError = string.Empty;

			OnInstructionResponse instructionCallback = delegate (string res) { isCompleted = true; };
			OnFailure failureCallback = delegate (FailureResponse failureResponse)
			{
				lastError = FormatFailureResponse(failureResponse);
				isCompleted = true;
			};

			var exit_wait = new ExitWaitDelegate(() => { return isCompleted; });

			try
			{
				m_ssnLmaxSession.CancelOrder(cancelOrderRequest, instructionCallback, failureCallback);
			}
			catch (Exception ex)
			{
				Core.Instance.Loggers.Log(ex, "", LoggingLevel.Error);
				error = ex.Message;
				return false;
			}

			LmaxClient.WaitForExit(10, 1000, exit_wait);
			if (!isCompleted)
			{
				error = "Unable to initiate order placing process. Please try later";
				return false;
			}

			if (!string.IsNullOrEmpty(lastError))
			{
				error = lastError;
				return false;
			}

			// Nothing here seeds _orders[instructionId] with null, so an entry from an earlier
			// event for this instruction id would satisfy the wait at once.
			var timeout_exit_wait = new ExitWaitDelegate(() => { return _orders[instructionId] != null; });
			LmaxClient.WaitForExit(10, 2000, timeout_exit_wait);

			// Only a rejection string counts as failure; a missing answer after the wait is
			// reported as success.
			lastError = _orders[instructionId] as string;
			if (lastError != null)
			{
				error = lastError;
				return false;
			}
			error = string.Empty;
			return true;
		}

		/// <summary>
		/// Изменить стоп и тейк для ордера
		/// </summary>
		/// <param name="instrumentID">id инструмента</param>
		/// <param name="orderId">id ордера</param>
		/// <param name="orderCategory">категория ордера</param>
		/// <param name="stopLossPrice">цена стопа</param>
		/// <param name="takeProfitPrice">цена тейка</param>
		/// <returns>Текст ошибки</returns>
		internal string UpdateOrder(long instrumentID, string orderId, string orderCategory, decimal? stopLossPrice, decimal? takeProfitPrice)
		{
			bool isCompleted = false;
			string strLastError = string.Empty;

			OnInstructionResponse instructionCallback = delegate (string res)
			{
				isCompleted = true;
			};
			OnFailure failureCallback = delegate (FailureResponse failureResponse)
			{
				strLastError = FormatFailureResponse(failureResponse);
				isCompleted = true;
			};
			var exit_wait = new ExitWaitDelegate(() =>
			{
				return isCompleted;
			});

			try
			{
				AmendStopLossProfitRequest amendRequest = new AmendStopLossProfitRequest(instrumentID, orderCategory, orderId, stopLossPrice, takeProfitPrice);
				m_ssnLmaxSession.AmendStops(amendRequest, instructionCallback, failureCallback);
			}
			catch (Exception ex)
			{
				Core.Instance.Loggers.Log(ex, "", LoggingLevel.Error);
				return ex.Message;
			}

			LmaxClient.WaitForExit(10, 1000, exit_wait);
			// Amend does not wait for an order event; an empty string means the instruction was
			// accepted.
			if (isCompleted)
			{
				return strLastError;
			}
			else
			{
				return "Unable to initiate order placing process. Please try later";
			}
		}

		/// <summary>
		/// Закрыть позицию
		/// </summary>
		/// <param name="orderSpecification">Детали ордера на закрытие</param>
		/// <param name="error">Детали об ошибки</param>
		/// <returns>Успешно / неуспешно (true/false)</returns>
		internal bool ClosePosition(ClosingOrderSpecification orderSpecification, out String error)
		{
			bool isCompleted = false;
			string lastError = string.Empty;

			OnInstructionResponse instructionCallback = delegate (string res) { isCompleted = true; };
			OnFailure failureCallback = delegate (FailureResponse failureResponse)
			{
				lastError = FormatFailureResponse(failureResponse);
				isCompleted = true;
			};

			var exit_wait = new ExitWaitDelegate(() =>
			{
				return isCompleted;
			});

			try
			{
				m_ssnLmaxSession.PlaceClosingOrder(orderSpecification, instructionCallback, failureCallback);
			}
			catch (Exception ex)
			{
				Core.Instance.Loggers.Log(ex, "", LoggingLevel.Error);
				error = ex.Message;
				return false;
			}

			LmaxClient.WaitForExit(10, 1000, exit_wait);
			if (!isCompleted)
			{
				error = "Unable to initiate order placing process. Please try later";
				return false;
			}

			if (!string.IsNullOrEmpty(lastError))
			{
				error = lastError;
				return false;
			}

			var timeout_exit_wait = new ExitWaitDelegate(() =>
			{
				return _orders[orderSpecification.InstructionId] != null;
			});
			LmaxClient.WaitForExit(10, 2000, timeout_exit_wait);

			// As with cancel, success is assumed unless a rejection reason has arrived for this
			// instruction id within the wait.
			lastError = _orders[orderSpecification.InstructionId] as string;
			if (lastError != null)
			{
				error = lastError;
				return false;
			}

			error = string.Empty;
			return true;
		}

		internal Order.Order GetOrderStatusByInstructionId(string instrumentIdInstructionIdJointly)
		{
			Order.Order ord;
			FOrdersByInstructionID.TryGetValue(instrumentIdInstructionIdJointly, out ord);
			return ord;
		}

		public event Action OnPingSuccsess
		{
			add { this._onPingSuccess += value; }
			remove { this._onPingSuccess -= value; }
		}

		public event Action OnPingFailed
		{
			add { this._onPingFailed += value; }
			remove { this._onPingFailed -= value; }
		}

		/// <summary>
		/// Отправить запрос на ping
		/// </summary>
		/// <param name="id">id запроса</param>
		public void SendHeartBeatRequest(string id)
		{
			try
			{
				var hearBeat = new HeartbeatRequest(id);
				m_ssnLmaxSession.RequestHeartbeat(hearBeat, RequestHeartbeat_Success, RequestHeartbeat_Failure);
			}
			catch (Exception ex)
			{
				Core.Instance.Loggers.Log(ex, "", LoggingLevel.Error);
			}
		}
		/// <summary>
		/// Отправить запрос на ping
		/// </summary>
		/// <param name="key">id запроса</param>
		internal void SendHeartBeatRequest_async(string key)
		{
			// Unlike SendHeartBeatRequest, this raises neither ping event; its result only reaches
			// the log on failure.
			m_ssnLmaxSession.RequestHeartbeat(new HeartbeatRequest(key), HandleSubscribeSuccess, HandleSubscribeFailure);
		}

		public void RequestHeartbeat_Success()
		{
			this._onPingSuccess?.Invoke();
		}

		public void RequestHeartbeat_Failure(FailureResponse failureResponse)
		{
			this._onPingFailed?.Invoke();
		}

		/// <summary>
		/// Подписка на L2 информацию по лоту
		/// </summary>
		/// <param name="instrument">код лота</param>
		/// <param name="enable">Включить / выключить (true / false)</param>
		public void LevelSubsription(string instrument, bool enable)
		{
			// Level 2 data comes only over the market data FIX session, so in other connection
			// modes this does nothing.
			if(m_FixMarektData!=null && connectionType == LmaxClientConnectionType.NET_AND_FIX)
				m_FixMarektData.MarketDataSubsription(instrument, enable);
		}

		/// <summary>
		/// Получить список сделок с бирж за указанный период
		/// </summary>
		/// <param name="start">Начало периода</param>
		/// <param name="End">GMT конец периода</param>
		/// <returns></returns>
		public List<LMAXFixTrade> GetTrades(DateTime start, DateTime End)
		{
			// Trades come from the trade FIX session; in other modes an empty list is returned.
			if (m_FixTrade != null && connectionType == LmaxClientConnectionType.NET_AND_FIX)
				return m_FixTrade.GetTrades(start, End);
			return new List<LMAXFixTrade>();
		}

		/// <summary>
		/// Генерирует событие о новых данных, полученных от LMAX по Fix
		/// </summary>
		/// <param name="msg"></param>
		private void OnMessageFromFix(object msg)
		{
			ReceiveMarketInfo(msg);
		}

		/// <summary>
		/// Закрывает сессию с LMAX	
		/// </summary>
		private void Dispose()
		{
			if(m_FixTrade!=null)
			{
				m_FixTrade.Dispose();
				m_FixTrade = null;
			}

			if (m_FixMarektData != null)
			{
				m_FixMarektData.Dispose();
				m_FixMarektData = null;
			}
		}

		/// <summary>
		/// Ожидание завершения задачи
		/// </summary>
		/// <param name="sleepTime">тайм аут в мил. сек.</param>
		/// <param name="timeoutMs">максимальное ожидание в мил. сек.</param>
		/// <param name="callback"></param>
		private static void WaitForExit(int sleepTime, int timeoutMs, ExitWaitDelegate callback)
		{
			// The wait runs on a pool task; the polling loop itself also stops once timeoutMs has
			// passed, so a condition that never becomes true does not keep the task running.
			DateTime dtStart = DateTime.Now;
			Task.Factory.StartNew(() =>
			{
				while (!callback() && (DateTime.Now - dtStart).TotalMilliseconds < timeoutMs)
					Thread.Sleep(sleepTime);
			}).Wait(timeoutMs);
		}
	}
}
