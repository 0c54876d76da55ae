/*
 * Wraps a DeribitWebSocket with request/response matching by request id, channel subscription
 * bookkeeping and event fan-out. SendRequest registers a DeribitResponseWaiter before sending and
 * blocks until OnMessageReceived fills it in, with ParseResponse choosing the typed result by the
 * waiter's Method. Incoming messages that carry a method value go to ProcessChannelData, which
 * deserializes channel payloads and raises the public events. The instruments dictionary holds a
 * DeribitInstrumentState per instrument, with its subscribed channel types, last quote and
 * underlying price, and every access to it takes a lock on the dictionary. Connect calls
 * SendHeartbeatRequest once the socket connects, and Disconnect calls it again before closing.
 */
namespace DeribitVendor
{
  using System;
  using System.Collections.Generic;
  using System.Diagnostics;
  using System.Linq;
  using System.Threading;
  using API.Models;
  using Newtonsoft.Json;
  using Newtonsoft.Json.Linq;
  using TradingPlatform.BusinessLayer;
  using TradingPlatform.BusinessLayer.Integration;

  internal class DeribitWebSocketApi
  {
    /// <summary>
    /// Measures round-trip time: restarted when the test request goes out and stopped when a
    /// response with id pingRequestId arrives, at which point its elapsed time becomes PingTime.
    /// </summary>
    private readonly Stopwatch pingStopwatch;
    private readonly int pingRequestId;

    protected readonly DeribitWebSocket socket;
    /// <summary>
    /// Pending requests keyed by request id. Callers and the socket's receive handler both touch
    /// it, so every access locks the dictionary itself.
    /// </summary>
    protected readonly Dictionary<long, DeribitResponseWaiter<DeribitResponse>> responseWaiters;
    /// <summary>
    /// Keyed by the instrument name passed to the subscription methods; the ticker methods key by
    /// their broker argument.
    /// </summary>
    protected readonly Dictionary<string, DeribitInstrumentState> instruments;

    private TimeSpan pingTime;
    public TimeSpan PingTime
    {
      get { return pingTime; }
      protected set { pingTime = value; }
    }

    public bool IsConnected => socket.State == WebSocket4Net.WebSocketState.Open;

    /// <summary>
    /// Static, so ids are unique across all instances; it starts at 10, so the first
    /// GetNextRequestId returns 11.
    /// </summary>
    private static long requestIdCounter = 10;
    private Action<DeribitDailyInfo> dailyInfo;
    public event Action<DeribitDailyInfo> DailyInfo
    {
      add => dailyInfo += value;
      remove => dailyInfo -= value;
    }

    private Action<DeribitQuote> quotes;
    public event Action<DeribitQuote> Quotes
    {
      add => quotes += value;
      remove => quotes -= value;
    }

    private Action<DeribitTrade> trades;
    public event Action<DeribitTrade> Trades
    {
      add => trades += value;
      remove => trades -= value;
    }

    private Action<DeribitResponse> heartbeat;
    public event Action<DeribitResponse> Heartbeat
    {
      add => heartbeat += value;
      remove => heartbeat -= value;
    }

    private Action<DeribitTicker> instTicker;
    public event Action<DeribitTicker> InstTicker
    {
      add => instTicker += value;
      remove => instTicker -= value;
    }

    private DeribitTickerCalcIvHandler instTickerCalcIv;
    public event DeribitTickerCalcIvHandler InstTickerCalcIv
    {
      add => instTickerCalcIv += value;
      remove => instTickerCalcIv -= value;
    }

    private DeribitIndexPriceChangedHandler indexPriceChanged;
    public event DeribitIndexPriceChangedHandler IndexPriceChanged
    {
      add => indexPriceChanged += value;
      remove => indexPriceChanged -= value;
    }

    /// <summary>
    /// Only creates the socket and hooks its events; nothing is sent until Connect.
    /// </summary>
    public DeribitWebSocketApi(string url)
    {
      responseWaiters = new Dictionary<long, DeribitResponseWaiter<DeribitResponse>>();
      instruments = new Dictionary<string, DeribitInstrumentState>();
      pingStopwatch = new Stopwatch();
      socket = new DeribitWebSocket(url);

      socket.RequestSent += OnRequestSent;
      socket.MessageReceived += OnMessageReceived;
    }

    /// <summary>
    /// error is always null here; the result is whatever socket.Connect reports, and the heartbeat
    /// request is sent only when that succeeds.
    /// </summary>
    internal virtual bool Connect(CancellationToken token, out DeribitError error)
    {
      error = null;
      var success = socket.Connect(token);
      if (success)
        SendHeartbeatRequest(a.j.냕());

      return success;
    }

    /// <summary>
    /// The heartbeat request is sent before the socket closes so it still goes out over the open
    /// connection; stopping the stopwatch stops a pending ping from being measured.
    /// </summary>
    internal virtual void Disconnect()
    {
      SendHeartbeatRequest(a.j.냀());

      pingStopwatch.Stop();
      socket.Disconnect();
    }

    /// <summary>
    /// Tells three message shapes apart: a method value means a server-pushed notification, an id
    /// means a reply to a request, and an error alone is passed to Heartbeat. Any exception is
    /// logged and swallowed, so a malformed message does not escape into the socket's event.
    /// </summary>
    protected virtual void OnMessageReceived(JContainer result)
    {
      try
      {
        var method = result[a.j.냞()];
        var error = result[a.j.냼()];

        if (method != null)
        {
          var methodValue = method.ToString();
          var data = result[a.j.넄()];
          // Notifications with a missing or empty payload are dropped.
          if (data == null || !data.HasValues)
            return;

          if (methodValue == a.j.냮())
          {
            // The string field is split on '.' by ProcessChannelData to pick the type, and the
            // other token is the payload it deserializes.
            var resultChanel = data[a.j.냴()];
            if (resultChanel == null)
              return;

            var resultData = data[a.j.냖()]?.ToString();
            if (resultData == null)
              return;

            ProcessChannelData(resultData, resultChanel);
          }
          else if (methodValue == a.j.냄())
          {
            var testRequest = data[a.j.냋()];
            if (testRequest == null)
              return;

            // Only a test notification whose field holds this exact value gets a reply through
            // SendTestRequest.
            if (testRequest.Value<string>() == a.j.낟())
              SendTestRequest();
          }
        }
        else if (result[a.j.냆()] != null)
        {
          var requestId = result[a.j.냆()].Value<long>();
          var resultChanel = result[a.j.냘()];

          // The lookup is locked, but parsing into the waiter happens outside the lock.
          DeribitResponseWaiter<DeribitResponse> response;
          lock (responseWaiters)
            responseWaiters.TryGetValue(requestId, out response);

          if (response != null)
          {
            // An error reply is deserialized as a plain DeribitResponse so its Error is filled; a
            // reply with a result field is parsed into the typed result for its method.
            if (error != null && error.HasValues)
              response.Response = result.ToObject<DeribitResponse>();
            else if (resultChanel != null)
              ParseResponse(response, result);

            // Fallback for methods ParseResponse has no case for. isFinish is set last so the
            // waiting caller sees a complete Response.
            response.Response ??= result.ToObject<DeribitResponse>();
            response.isFinish = true;
          }

          if (pingRequestId == requestId && pingStopwatch.IsRunning)
          {
            pingStopwatch.Stop();
            PingTime = pingStopwatch.Elapsed;
          }
        }
        else if (error != null)
        {
          // A message with neither a method nor an id but with an error goes to Heartbeat
          // subscribers.
          var errorResponse = result.ToObject<DeribitResponse>();
          heartbeat?.Invoke(errorResponse);
        }
      }
      catch (Exception exp)
      {
        Core.Instance.Loggers.Log(exp, a.j.날(), LoggingLevel.System);
      }
    }

    /// <summary>
    /// The type is the text before the first '.', so "a.b.c" selects "a".
    /// </summary>
    protected virtual void ProcessChannelData(string resultType, JToken data)
    {
      var type = resultType.Split('.')[0];

      if (type == a.j.남())
      {
        var resultData = data.ToObject<DeribitDailyInfo[]>();

        // Equal adjacent timestamps are bumped by one, compared against the previous item's
        // adjusted value: 1000, 1000, 1001 becomes 1000, 1001, 1002.
        long lastTimestamp = 0;
        foreach (var item in resultData)
        {
          if (item.Timestamp == lastTimestamp)
            item.Timestamp = lastTimestamp + 1;

          dailyInfo?.Invoke(item);
          lastTimestamp = item.Timestamp;
        }

        return;
      }

      if (type == a.j.낺())
      {
        var resultData = data.ToObject<DeribitQuote>();

        // The quote is stored only for tracked instruments, but Quotes is raised either way.
        lock (instruments)
          if (instruments.TryGetValue(resultData.InstrumentName, out var instr))
            instr.LastQuote = resultData;

        quotes?.Invoke(resultData);
        return;
      }

      if (type == a.j.낚())
      {
        var resultData = data.ToObject<DeribitTrade>();
        trades?.Invoke(resultData);
        return;
      }

      if (type == a.j.냸())
      {
        var resultData = data.ToObject<DeribitTicker>();
        // InstTicker is raised for every ticker; only tracked instruments go on to the index-price
        // and implied-volatility steps.
        instTicker?.Invoke(resultData);

        DeribitInstrumentState instr;
        lock (instruments)
          instruments.TryGetValue(resultData.InstrumentName, out instr);

        if (instr != null)
        {
          // IndexPriceChanged fires only when the underlying price differs from the stored one.
          // The timestamp is read as Unix milliseconds, and the stored price is updated after the
          // event.
          if (!string.IsNullOrEmpty(resultData.UnderlyingIndex) && 
              instr.UnderlyingPrice != resultData.UnderlyingPrice)
          {
            indexPriceChanged?.Invoke(resultData.UnderlyingIndex, (double)resultData.UnderlyingPrice, DateTimeOffset.FromUnixTimeMilliseconds(resultData.Timestamp).DateTime);
            instr.UnderlyingPrice = resultData.UnderlyingPrice;
          }

          // Captured before UpdateTicker runs, so it reflects the state before this ticker;
          // InstTickerCalcIv fires only when UpdateTicker returns true.
          var firstTicker = instr.DayBar == null;
          if (instr.UpdateTicker(resultData))
            instTickerCalcIv?.Invoke(resultData, firstTicker);
        }
      }
    }

    /// <summary>
    /// Picks the JsonRpcResult type from the waiter's Method, the same value the Get methods put in
    /// their request. Methods with no case leave Response null, so the caller falls back to a plain
    /// DeribitResponse. SendRequest&lt;T&gt; casts the result, so T must match the type chosen
    /// here.
    /// </summary>
    protected virtual void ParseResponse(DeribitResponseWaiter<DeribitResponse> response, JContainer result)
    {
      switch (response.Method)
      {
        case var method when method == a.j.낸():
          response.Response = result.ToObject<JsonRpcResult<IList<DeribitCurrency>>>();
          return;
        case var method when method == a.j.낦():
          response.Response = result.ToObject<JsonRpcResult<IList<DeribitInstrument>>>();
          return;
        case var method when method == a.j.낽():
          response.Response = result.ToObject<JsonRpcResult<IList<DeribitTicker>>>();
          return;
        case var method when method == a.j.냵():
          response.Response = result.ToObject<JsonRpcResult<DeribitTradeHistory>>();
          return;
        case var method when method == a.j.냚():
          response.Response = result.ToObject<JsonRpcResult<DeribitHistoryData>>();
          return;
      }
    }

    /// <summary>
    /// Runs for every request the socket sends, so the stopwatch restarts whenever a test request
    /// goes out.
    /// </summary>
    protected virtual void OnRequestSent(DeribitRequest request)
    {
      if (request.Method == a.j.냇())
        pingStopwatch.Restart();
    }

    internal IList<DeribitCurrency> GetCurrencies(CancellationToken token, out DeribitError error)
    {
      var request = new DeribitRequest
      {
        Method = a.j.낸()
      };

      // Returns null on error, timeout or cancellation; error carries the server's error when
      // there was one.
      return SendRequest<IList<DeribitCurrency>>(request, token, out error)?.Result;
    }

    internal IList<DeribitInstrument> GetInstruments(CancellationToken token, string currency, string kind, bool expired, out DeribitError error)
    {
      var request = new DeribitRequest
      {
        Method = a.j.낦(),
        Params = new Dictionary<string, object>
        {
          { a.j.넁(), currency },
          { a.j.넏(), kind },
          { a.j.냧(), expired }
        }
      };

      return SendRequest<IList<DeribitInstrument>>(request, token, out error)?.Result;
    }

    internal DeribitTradeHistory GetTradeHistory(string currency, string kind, long start, long end, CancellationToken token, out DeribitError error)
    {
      var request = new DeribitRequest
      {
        Method = a.j.냵(),
        Params = new Dictionary<string, object>
        {
          { a.j.냪(), currency },
          { a.j.냟(), start },
          { a.j.넑(), end },
          { a.j.낵(), kind }
        }
      };

      return SendRequest<DeribitTradeHistory>(request, token, out error)?.Result;
    }

    internal DeribitHistoryData GetHistoryData(string currency, long start, long end, int count, bool continuation, DeribitResolution resolution, CancellationToken token, out DeribitError error)
    {
      var request = new DeribitRequest
      {
        Method = a.j.냚(),
        Params = new Dictionary<string, object>
        {
          { a.j.냪(), currency },
          { a.j.냟(), start },
          { a.j.넑(), end },
          { a.j.났(), count },
          { a.j.낡(), continuation },
          { a.j.낲(), resolution.GetEnumMember() },
        }
      };

      return SendRequest<DeribitHistoryData>(request, token, out error)?.Result;
    }

    internal IList<DeribitTicker> GetBookSummaries(string currency, CancellationToken token, out DeribitError error)
    {
      var request = new DeribitRequest
      {
        Method = a.j.낽(),
        Params = new Dictionary<string, object>
        {
          { a.j.냪(), currency }
        }
      };

      return SendRequest<IList<DeribitTicker>>(request, token, out error)?.Result;
    }

    #region Methods
    #region Private

    /// <summary>
    /// Sends the given method with a fixed parameter value of 10.
    /// </summary>
    private void SendHeartbeatRequest(string method)
    {
      var request = new DeribitRequest
      {
        Method = method,
        Params = new Dictionary<string, object>
        {
          [a.j.낕()] = 10
        }
      };

      socket.Send(request);
    }

    private void SendTestRequest()
    {
      var request = new DeribitRequest
      {
        Method = a.j.냇(),
        Id = pingRequestId
      };

      socket.Send(request);
      pingStopwatch.Restart();
    }

    #endregion Private
    #region Internal

    internal void SubscribeDailyInfo(string instrument, CancellationToken token)
    {
      // An interval of 0 takes the suffix of the non-positive branch in UpdateSubscription. Quotes
      // pass no interval and get no suffix, and tickers pass 100.
      UpdateSubscription(a.j.낢(), instrument, a.j.남(), 0);
    }

    internal void UnsubscribeDailyInfo(string instrument, CancellationToken token)
    {
      UpdateSubscription(a.j.낶(), instrument, a.j.남(), 0);
    }

    internal void SubscribeQuotes(string instrument, CancellationToken token)
    {
      UpdateSubscription(a.j.낢(), instrument, a.j.낺());
    }

    internal void UnsubscribeQuotes(string instrument, CancellationToken token)
    {
      UpdateSubscription(a.j.낶(), instrument, a.j.낺());
    }

    internal void SubscribeTrades(string instrument, CancellationToken token)
    {
      UpdateSubscription(a.j.낢(), instrument, a.j.낚(), 0);
    }

    internal void UnsubscribeTrades(string instrument, CancellationToken token)
    {
      UpdateSubscription(a.j.낶(), instrument, a.j.낚(), 0);
    }

    internal void SubscribeTicker(string instrument, string broker, CancellationToken token)
    {
      DeribitInstrumentState instr;
      lock (instruments)
        if (!instruments.TryGetValue(broker, out instr))
          instruments[broker] = instr = new DeribitInstrumentState();

      // Marks the ticker as wanted on its own, so unsubscribing other channels of this instrument
      // keeps the ticker channel alive.
      instr.IsUsedForSynthetic = true;

      UpdateSubscription(a.j.낢(), broker, a.j.냸(), 100);
    }

    internal void UnsubscribeTicker(string instrument, string broker, CancellationToken token)
    {
      DeribitInstrumentState instr;
      lock (instruments)
        if (!instruments.TryGetValue(broker, out instr))
          return;

      instr.IsUsedForSynthetic = false;

      UpdateSubscription(a.j.낶(), broker, a.j.냸(), 100);
    }

    /// <summary>
    /// Builds the channel as type, separator, instrument and an optional interval segment, updates
    /// the instrument's state, and sends one request whose list may also carry a ticker channel
    /// added or dropped here.
    /// </summary>
    private void UpdateSubscription(string request, string instrument, string type, int? interval = null)
    {
      var channel = type + a.j.낾() + instrument;

      if (interval != null)
        channel += interval <= 0 ? a.j.낓() : $"{a.j.낾()}{interval}{a.j.낻()}";

      var @params = new List<object> { channel };

      lock (instruments)
      {
      // When subscribing, any type other than the ticker type also pulls in a ticker channel
      // (marked IsTickerSelfSubscribed) in the same request. When the type is the ticker type
      // itself, it was just added, so no self-subscription happens.
      if (request == a.j.낢())
      {
        if (!instruments.TryGetValue(instrument, out var instr))
          instruments[instrument] = instr = new DeribitInstrumentState();

        if (!instr.ChannelSubs.Contains(type))
          instr.ChannelSubs.Add(type);

        if (!instr.ChannelSubs.Contains(a.j.냸()))
        {
          instr.ChannelSubs.Add(a.j.냸());
          instr.IsTickerSelfSubscribed = true;
          @params.Add(a.j.냐() + instrument + a.j.냝());
        }
      }
      else if (request == a.j.낶())
      {
        // State changes only when the type is tracked, but the request is still sent below.
        if (instruments.TryGetValue(instrument, out var instr) && instr.ChannelSubs.Contains(type))
        {
          // Unsubscribing the ticker type while the ticker is self-subscribed returns without
          // sending anything.
          if (type == a.j.냸() && instr.IsTickerSelfSubscribed)
            return;

          // Other types are always removed; the ticker type is removed only when neither the
          // synthetic flag nor the self-subscription needs it.
          if (type != a.j.냸() || !instr.IsUsedForSynthetic && !instr.IsTickerSelfSubscribed)
            instr.ChannelSubs.Remove(type);

          // Drops the self-subscribed ticker once it is the only channel left and the synthetic
          // flag is off. For example, with subs {quotes type, ticker type}, unsubscribing quotes
          // empties all but the ticker, so its channel is added to this unsubscribe request.
          if (!instr.IsUsedForSynthetic &&
              instr.IsTickerSelfSubscribed &&
              instr.ChannelSubs.Count == 1 &&
              instr.ChannelSubs.Contains(a.j.냸()))
          {
            instr.ChannelSubs.Remove(a.j.냸());
            instr.IsTickerSelfSubscribed = false;
            @params.Add(a.j.냐() + instrument + a.j.냝());
          }
        }

        // The state entry is removed once it reports no subscriptions.
        if (instr is { HasSubscriptions: false })
          instruments.Remove(instrument);
      }
      }

      var requestData = new DeribitRequest
      {
        Method = request,
        Params = new Dictionary<string, object>
        {
          [a.j.냜()] = @params.ToList()
        }
      };
      socket.Send(requestData);
    }

    #endregion Internal
    #region Protected

    /// <summary>
    /// The waiter is registered before Send so a fast reply finds it. The call blocks for up to
    /// five minutes or until the token fires, and returns null when there is no reply or the reply
    /// has an error.
    /// </summary>
    protected JsonRpcResult<T> SendRequest<T>(DeribitRequest request, CancellationToken token, out DeribitError error) where T : class
    {
      error = null;
      var response = new DeribitResponseWaiter<DeribitResponse>(request.Id)
      {
        Method = request.Method
      };

      lock (responseWaiters)
        responseWaiters[response.RequestId] = response;
      socket.Send(request);
      response.WaitForResponse(TimeSpan.FromMinutes(5), token);

      if (response.Response != null)
      {
        error = response.Response.Error;

        if (error == null)
          return (JsonRpcResult<T>)response.Response;
      }

      return null;
    }

    /// <summary>
    /// Same flow as the generic overload but returns the untyped DeribitResponse without a cast.
    /// </summary>
    protected DeribitResponse SendRequest(DeribitRequest request, CancellationToken token, out DeribitError error)
    {
      error = null;
      var response = new DeribitResponseWaiter<DeribitResponse>(request.Id)
      {
        Method = request.Method
      };

      lock (responseWaiters)
        responseWaiters[response.RequestId] = response;
      socket.Send(request);
      response.WaitForResponse(TimeSpan.FromMinutes(5), token);

      if (response.Response != null)
      {
        error = response.Response.Error;

        if (error == null)
          return response.Response;
      }

      return null;
    }

    /// <summary>
    /// Atomic increment, so concurrent callers on any instance never get the same id.
    /// </summary>
    protected long GetNextRequestId()
    {
      return Interlocked.Increment(ref requestIdCounter);
    }

    #endregion Protected
    #endregion Methods
  }
}
