/*
 * Runs a request/reply and market-data client over MQTT on a WebSocket. Requests are serialized to
 * JSON and published on the IN + ClientId topic, and replies arrive on OUT + ClientId, where 처리
 * routes them by message type. Each blocking request registers a waiter in responseWaiters under
 * its MId before sending and is completed when a reply carries that number as MID_REF. Per-symbol
 * subscription state lives in 요구, and streaming updates fan out from it to the events. 연결 must
 * succeed before any request, and 비우기 tears the connection down.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using BellaVio.API;
using BellaVio.메시지;
using BellaVio.이벤트;
using MQTTnet;
using MQTTnet.Formatter;
using MQTTnet.Protocol;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using TradingPlatform.BusinessLayer;
using CommunityToolkit.HighPerformance;

namespace BellaVio.특성
{
    internal class 로깅소켓 : MQTT소켓기반
    {
        /// <summary>
        /// Message-type names compared in 처리; MID_REF and MESSAGE are used there as JSON token
        /// paths instead.
        /// </summary>
        private const string SERVER_READY = "SERVER_READY";
        private const string HEARTBEAT = "HEARTBEAT";
        private const string MARKET_DATA_UPDATE = "MARKET_DATA_UPDATE";
        private const string INDICATORS_UPDATE = "INDICATORS_UPDATE";
        private const string INDICATORS_SUBSCRIBE_REPLY = "INDICATORS_SUBSCRIBE_REPLY";
        private const string MESSAGE = "MESSAGE";
        private const string MID_REF = "MID_REF";
        private const string SUBSCRIPTIONS = "SUBSCRIPTIONS";
        /// <summary>
        /// Reserved waiter key for the SERVER_READY reply, which is matched by its type rather than
        /// by MID_REF.
        /// </summary>
        private const long 서버준비요청ID = long.MinValue;
        private readonly 정리기 킹;
        /// <summary>
        /// Keyed by symbol, with one entry holding every subscription type for that symbol; entries
        /// are created on first subscribe and removed once nothing main is left.
        /// </summary>
        private readonly IDictionary<string, 구독정보> 요구;
        protected readonly MQTT연결설정 설정;
        protected readonly JsonSerializer Json;
        /// <summary>
        /// Keyed by request MId; an entry exists only while its 보내기 call is waiting, so replies
        /// outside that window are dropped.
        /// </summary>
        protected readonly ConcurrentDictionary<long, 응답대기자> responseWaiters;
        protected IMqttClient client;

        /// <summary>
        /// False until 연결 has created the client.
        /// </summary>
        internal bool IsConnected => client != null && client.IsConnected;

        internal MQTT연결설정 ClientSettings => 설정;

        public TimeSpan? RoundTripTime { get; internal set; }

        internal event 시세처리기 EquityEvent;

        internal event 체결처리기 TradeEvent;

        internal event 견적처리기 MarketQuoteReceived;

        internal event 호가처리기 DepthEvent;

        internal event 호가스냅샷처리기 DepthSnapshotEvent;

        public 로깅소켓(MQTT연결설정 목록)
        {
            설정 = 목록;
            킹 = new 정리기(this);
            요구 = new ConcurrentDictionary<string, 구독정보>();
            responseWaiters = new ConcurrentDictionary<long, 응답대기자>();
            Json = new JsonSerializer { NullValueHandling = NullValueHandling.Ignore };
        }

        /// <summary>
        /// Blocks on the connect task; 명령 first holds the broker's reason string, then the
        /// server-ready error text once the connect itself succeeds.
        /// </summary>
        public virtual bool 연결(CancellationToken 대기, out string 명령)
        {
            var 주소 = (설정.UseSSL ? "wss://" : "ws://")
                + 설정.Host + ":" + 설정.Port
            + "/base64/mqtt";

            // The whole settings object is sent as JSON in the username field with no password,
            // over MQTT 3.1.1 with a 30 s keep-alive and a clean session.
            var 연결설정 = new MqttClientOptionsBuilder()
                .WithClientId(설정.ClientId)
                .WithCredentials(JsonConvert.SerializeObject(설정), (byte[])null)
                .WithProtocolVersion(MqttProtocolVersion.V311).WithConnectionUri(주소)
                .WithKeepAlivePeriod(TimeSpan.FromSeconds(30)).WithCleanSession(true)
                .Build();
            client = new MqttClientFactory().CreateMqttClient();
            // The handler is attached before connecting, so it is already in place when 서버준비
            // subscribes to the reply topic.
            client.ApplicationMessageReceivedAsync += 처리;
            var 호출자 = client.ConnectAsync(연결설정, 대기).Result;
            명령 = 호출자.ReasonString;
            if (호출자.ResultCode != MqttClientConnectResultCode.Success)
                return false;

            // Waits up to the default 60 s for SERVER_READY; 킹 is started only when that succeeds.
            var 일류 = 서버준비(대기);
            명령 = 일류.FormattedError;
            if (일류.IsSuccess)
                킹.생성();

            return 일류.IsSuccess;
        }

        /// <summary>
        /// Needs the client created by 연결. Clearing the waiters first means replies that arrive
        /// during teardown find no waiter, while calls already blocked keep their own waiter and
        /// end by timeout or cancellation.
        /// </summary>
        public virtual void 비우기()
        {
            responseWaiters.Clear();
            킹.파괴();
            client.ApplicationMessageReceivedAsync -= 처리;
            client.DisconnectAsync().Wait(); client.Dispose();
        }

        internal 검색결과 정의(string 출처, int 최대치, CancellationToken 대기)
        {
            var 요청하다 = new 정의요청
            {
                MaxCount = 최대치,
                PreferActive = true,
                SearchFilter = 출처
            };
            // Takes only the first reply message; with no messages the result is null.
            return 보내기<정의응답>(요청하다, 대기).Messages.FirstOrDefault()?.SearchResult;
        }

        internal 심볼정보[] 심볼정보(IEnumerable<string> 련결체, CancellationToken 대기)
        {
            var 요청하다 = new 심볼정보요청(련결체.ToArray());
            var 답변 = 보내기<심볼정보응답>(요청하다, 대기);
            return 결과확장.항목들(답변, 항목 => 항목.Definitions).ToArray() ?? Array.Empty<심볼정보>();
        }

        internal 심볼[] 심볼목록(string 종류, string 출처, CancellationToken 대기)
        {
            var 요청하다 = new 심볼요청
            {
                Exchange = 출처,
                SymbolOrGroup = 종류
            };
            var 답변 = 보내기<심볼응답>(요청하다, 대기);
            return 결과확장.항목들(답변, 항목 => 항목.Symbols).ToArray() ?? Array.Empty<심볼>();
        }

        internal 시장[] 시장(string 개제단, string 출처, CancellationToken 대기)
        {
            var 요청하다 = new 시장요청
            {
                Exchange = 출처,
                MarketGroup = 개제단
            };
            var 답변 = 보내기<시장응답>(요청하다, 대기);
            return 결과확장.항목들(답변, 항목 => 항목.Symbols).ToArray() ?? Array.Empty<시장>();
        }

        internal string[] 개제단(string 핵심, CancellationToken 대기)
        {
            var 요청하다 = new 개제단요청(핵심);
            var 답변 = 보내기<개제단응답>(요청하다, 대기);
            return 결과확장.항목들(답변, 항목 => 항목.Groups).ToArray() ?? Array.Empty<string>();
        }

        internal 상위배수[] 상위배수(string 수행, string 개제단, CancellationToken 대기)
        {
            var 요청하다 = new 상위배수요청
            {
                ExchangeSymbol = 수행,
                MarketGroup = 개제단,
                OptionType = 2,
                NearMoney = true,
            };
            var 답변 = 보내기<상위배수응답>(요청하다, 대기);
            return 결과확장.항목들(답변, 항목 => 항목.Symbols).ToArray() ?? Array.Empty<상위배수>();
        }

        /// <summary>
        /// The DateTime values become Unix milliseconds through DateTimeOffset, so an Unspecified
        /// or Local kind is read as local time. The call allows 120 s and leaves RoundTripTime
        /// untouched.
        /// </summary>
        internal 과거[] 과거(string 보조기, DateTime 시작, DateTime 종료, int 제한, CancellationToken 대기, out string 명령)
        {
            var 요청하다 = new 과거요청
            {
                Parameters = new[]
                {
                    new 과거조건
                    {
                        SymbolId = 보조기,
                        FromDate = new DateTimeOffset(시작).ToUnixTimeMilliseconds(),
                        ToDate = new DateTimeOffset(종료).ToUnixTimeMilliseconds(),
                        MaxLimit = 제한,
                        PreferEarlier = true
                    }
                }
            };
            var param = 요청하다;
            var 테스트 = 보내기<내역응답>(param, 대기, timeout: TimeSpan.FromSeconds(120), showDuration: false);
            명령 = 테스트?.FormattedError;
            // Trades from every result entry are flattened into one array.
            return 결과확장.항목들(테스트, 결과 => 결과.Result.SelectMany(항목 => 항목.Trades)).ToArray() ?? Array.Empty<과거>();
        }

        internal 기록[] 기록(string 보조기, int 제한, long mid, CancellationToken 대기, out string 명령)
        {
            var 요청하다 = new 기록요청(보조기, 제한, mid);
            // The 프록시 factory makes the waiter a 응답자 instead of the default 응답대기자.
            var 테스트 = 보내기<기록응답<기록>>(요청하다, 대기, 프록시, TimeSpan.FromSeconds(120), showDuration: false);
            명령 = 테스트.FormattedError;
            // After the history reply, a subscription for the same MId is sent and waited on for
            // up to 60 s more; its result is discarded.
            var subscribeRequest = new 기록구독 { MidSubscription = 요청하다.MId };
            보내기<응답>(subscribeRequest, 대기);
            return 결과확장.항목들(테스트, 결과 => 결과.Indicators).ToArray() ?? Array.Empty<기록>();
        }

        internal 기록[] 기록(string 보조기, int 제한, ValratecHistoryPeriod 기간, long mid, CancellationToken 대기, out string 명령)
        {
            // Same flow as the overload above, with the period passed in the request.
            var 요청하다 = new 기간별기록요청(보조기, 제한, 기간, mid);
            var 테스트 = 보내기<기록응답<기록>>(요청하다, 대기, 프록시, TimeSpan.FromSeconds(120), showDuration: false);
            명령 = 테스트.FormattedError;
            var subscribeRequest = new 기록구독 { MidSubscription = 요청하다.MId };
            보내기<응답>(subscribeRequest, 대기);
            return 결과확장.항목들(테스트, 결과 => 결과.Indicators).ToArray() ?? Array.Empty<기록>();
        }

        internal bool 구독(int 최대, CancellationToken 대기, out string 명령)
        {
            // Sets the server-side update rate cap and waits for the generic reply.
            var 무한 = new 무한구독 { MaxUpdatesPerSecond = 최대 };
            var 수행 = 보내기<응답>(무한, 대기);
            명령 = 수행.FormattedError;
            return 수행.IsSuccess;
        }

        internal void 구독(string 수행, CancellationToken 대기)
        {
            // Each wrapper here maps to one subscription type and direction; the reference
            // counting and the automatic Quote are handled in 등록하기.
            등록하기(수행, ValratecSubscriptionType.Last, subscribe: true);
        }

        internal void 시세구독(string 수행, CancellationToken 대기)
        {
            등록하기(수행, ValratecSubscriptionType.Quote, subscribe: true);
        }

        internal void 호가구독(string 수행, CancellationToken 대기)
        {
            등록하기(수행, ValratecSubscriptionType.Level2, subscribe: true);
        }

        internal void 구독해지(string 수행, CancellationToken 대기)
        {
            등록하기(수행, ValratecSubscriptionType.Last, subscribe: false);
        }

        internal void 시세구독해지(string 수행, CancellationToken 대기)
        {
            등록하기(수행, ValratecSubscriptionType.Quote, subscribe: false);
        }

        internal void 호가구독해지(string 수행, CancellationToken 대기)
        {
            등록하기(수행, ValratecSubscriptionType.Level2, subscribe: false);
        }

        /// <summary>
        /// For Last or Level2, an automatic Quote subscription follows the main one. Example: a
        /// Level2 subscribe on a new symbol creates the entry, registers Level2, and sends 킹.추가 for
        /// it. It then recurses with autoQuoteCall true to register Quote. Unsubscribing that
        /// Level2 releases it, recurses to release the automatic Quote, and that inner call
        /// disposes and removes the entry.
        /// </summary>
        private void 등록하기(string 수행, ValratecSubscriptionType 키, bool subscribe, bool autoQuoteCall = false)
        {
            bool requestQuotes;
            if (subscribe)
            {
                if (!요구.TryGetValue(수행, out var 선언))
                {
                    요구[수행] = 선언 = new 구독정보(수행);
                    // This adds the event's handlers as they are at this moment, so handlers
                    // attached to DepthEvent later do not reach entries that already exist.
                    선언.DepthEvent += DepthEvent;
                    선언.DepthSnapshotEvent += DepthSnapshotEvent;
                }
                // Read before 등록, so 킹.추가 runs only for the first registration of this type on the
                // symbol.
                bool hasSubscriptions = 선언.구독중(키);
                // Computed before 등록, so it looks at the state before this subscription was added.
                requestQuotes = 키 != ValratecSubscriptionType.Quote && !선언.HasMainSubscription;
                선언.등록(키, autoQuoteCall);
                if (!hasSubscriptions) 킹.추가(수행, 키);
            }
            else
            {
                // Unsubscribing a symbol with no entry does nothing, and no automatic Quote call
                // follows.
                if (!요구.TryGetValue(수행, out var 선언)) return;
                선언.해제(키, autoQuoteCall);
                // Computed after 해제, so it is true when this release left no main subscription.
                requestQuotes = 키 != ValratecSubscriptionType.Quote && !선언.HasMainSubscription;
                if (!선언.구독중(키)) 킹.제거(수행, 키);
                // With no main subscription left, and after any automatic Quote is released, the
                // handlers are detached and the entry is disposed and removed. Later updates for
                // this symbol are then skipped by the lookups in 처리.
                if (!선언.HasMainSubscription && (autoQuoteCall || !requestQuotes))
                {
                    선언.DepthEvent -= DepthEvent;
                    선언.DepthSnapshotEvent -= DepthSnapshotEvent;
                    선언.Dispose();
                    요구.Remove(수행);
                }
            }
            // The recursive call passes autoQuoteCall true, so it cannot recurse again, and the
            // Quote key alone never triggers it.
            if (!autoQuoteCall && requestQuotes) 등록하기(수행, ValratecSubscriptionType.Quote, subscribe, autoQuoteCall: true);
        }

        /// <summary>
        /// Publishes one batched request at once, without touching 요구 or 킹 and without waiting for
        /// a reply.
        /// </summary>
        public void 등록(IEnumerable<string> 수행, ValratecSubscriptionType 키, bool subscribe)
        {
            var 실행 = 설치(수행, 키, subscribe);
            발송(실행);
        }

        /// <summary>
        /// Symbols are enumerated once into an array, and any type other than the three listed
        /// throws ArgumentException.
        /// </summary>
        private static 방정식 설치(IEnumerable<string> 수행, ValratecSubscriptionType 키, bool subscribe)
        {
            방정식 수학;
            switch (키)
            {
                case ValratecSubscriptionType.Last:
                    수학 = new 구독요청(subscribe) { Symbols = 수행.ToArray() };
                    break;
                case ValratecSubscriptionType.Quote:
                    수학 = new 요청구독(subscribe) { Symbols = 수행.ToArray() };
                    break;
                case ValratecSubscriptionType.Level2:
                    수학 = new 응답구독(subscribe) { Symbols = 수행.ToArray() };
                    break;
                default:
                    throw new ArgumentException($"Unsupported subscription type: {키}");
            }
            return 수학;
        }

        /// <summary>
        /// Contains no await, so it runs synchronously on the receiving callback. Parse errors,
        /// payloads that are not a JSON object or array, and exceptions from event handlers are
        /// logged here and not passed on to the MQTT client.
        /// </summary>
        private async Task 처리(MqttApplicationMessageReceivedEventArgs 이벤트)
        {
            try
            {
                using var 읽기스트림 = 이벤트.ApplicationMessage.Payload.AsStream();
                using var 스트리밍 = new StreamReader(읽기스트림);
                using var 읽기엔트리 = new JsonTextReader(스트리밍);
                var 메세지 = Json.Deserialize<JContainer>(읽기엔트리);
                var 종류 = 메세지.SelectToken(MESSAGE_TYPE)?.ToString();
                처리(메세지, 종류);
            }
            catch (Exception 예외)
            {
                Core.Instance.Loggers.Log(예외, "Processing failed", LoggingLevel.System, OBJECTICED);
            }
        }

        /// <summary>
        /// Market-data updates go to the events through the entries in 요구. Replies are handed to
        /// waiters, and heartbeats and subscription notices are ignored.
        /// </summary>
        protected virtual void 처리(JContainer 메세지, string 키)
        {
            switch (키)
            {
                case SERVER_READY:
                    {
                        // If nothing is waiting for server-ready, the message is dropped.
                        if (!responseWaiters.TryGetValue(서버준비요청ID, out var 준비대기자)) break;
                        준비대기자.메시지추가(메세지);
                        break;
                    }
                case MARKET_DATA_UPDATE:
                    {
                        var 정보 = 메세지.ToObject<시장데이터>();
                        if (정보.Quotes != null)
                            foreach (var 견적 in 정보.Quotes)
                            {
                                // Updates for symbols without an entry in 요구 are skipped.
                                if (!요구.TryGetValue(견적.SymbolId, out var 선언)) continue;
                                // Captured before the change checks, so the EquityEvent flag marks
                                // a symbol's first quote.
                                var 도약 = 선언.LastQuote == null;
                                // Because of short-circuiting, 견적변경 runs only when Quote is
                                // subscribed. 시세변경 on the next line runs for every tracked quote.
                                if (선언.구독중(ValratecSubscriptionType.Quote) && 선언.견적변경(견적))
                                    MarketQuoteReceived?.Invoke(선언.Symbol, 견적);
                                if (선언.시세변경(견적))
                                    EquityEvent?.Invoke(선언.Symbol, 견적, 도약);
                            }
                        if (정보.Trades != null)
                            foreach (var 방법 in 정보.Trades)
                            {
                                if (!요구.TryGetValue(방법.SymbolId, out var 선언)) continue;
                                TradeEvent?.Invoke(선언.Symbol, 방법);
                            }
                        if (정보.Depths != null)
                            foreach (var 수심 in 정보.Depths)
                            {
                                if (!요구.TryGetValue(수심.SymbolId, out var 선언)) continue;
                                // The entry raises the depth events itself through the handlers
                                // attached in 등록하기.
                                선언.처리(수심);
                            }
                        break;
                    }
                case HEARTBEAT:
                    break;
                case INDICATORS_SUBSCRIBE_REPLY:
                    // A subscribe reply that carries a MESSAGE token is dropped; one without it is
                    // matched by MID_REF like any other reply.
                    if (메세지.SelectToken(MESSAGE) != null) break;
                    goto default;
                case SUBSCRIPTIONS:
                    break;
                default:
                    // A MID_REF that cannot convert to long throws here, and the async 처리 logs it.
                    // A missing MID_REF or a waiter that is no longer registered drops the
                    // message.
                    var 전부 = 메세지.SelectToken(MID_REF)?.Value<long>();
                    if (전부.HasValue && responseWaiters.TryGetValue(전부.Value, out var 대기자))
                        대기자.메시지추가(메세지);
                    break;
            }
        }

        private 요청결과<서버완료> 서버준비(CancellationToken 대기)
        {
            // 토픽구독 is passed as the send action, so the reply topic is subscribed only after the
            // reserved waiter is registered.
            return 보내기<서버완료>(토픽구독, 서버준비요청ID, 준비됨, 대기);
        }

        protected 요청결과<T> 보내기<T>(방정식 혼돈, CancellationToken 대기, Func<long, 응답대기자> fn = null, TimeSpan? timeout = default, bool showDuration = true) where T : 응답, new()
        {
            // The request's own MId and Message text become the correlation key and the error-text
            // prefix.
            return 보내기<T>(() => 발송(혼돈), 혼돈.MId, 혼돈.Message, 대기, fn, timeout, showDuration);
        }

        protected 요청결과<T> 보내기<T>(Action 동작, long mid, string request, CancellationToken waitUntil, Func<long, 응답대기자> operation = null, TimeSpan? timeout = default, bool showDuration = true) where T : 응답, new()
        {
            try
            {
                // The waiter is registered before the action runs, so a reply that arrives quickly
                // still finds it. With a duplicate mid the add fails: replies go to the waiter
                // already registered, and this call's waiter waits until its timeout.
                var waiter = operation?.Invoke(mid) ?? new 응답대기자(mid);
                responseWaiters.TryAdd(mid, waiter);
                Stopwatch duration = null;
                if (showDuration)
                {
                    duration = new Stopwatch();
                    duration.Start();
                }
                if (동작 != null)
                    동작.InvokeSafely();
                // Defaults to 60 s and also stops on the cancellation token.
                var hasResponded = waiter.WaitForResponse(timeout ?? TimeSpan.FromSeconds(60), waitUntil);
                // Removed right after waiting, so a reply that arrives later falls through 처리
                // unmatched.
                responseWaiters.TryRemove(mid, out _);
                duration?.Stop();
                if (!hasResponded)
                    return new 요청결과<T>($"{request} server timeout");
                if (waiter.Response == null)
                    return new 요청결과<T>($"{request} no returned value");
                // RoundTripTime changes only on a successful measured call.
                if (showDuration && duration != null)
                    RoundTripTime = duration.Elapsed;
                // Each collected reply message is converted separately to T.
                return new 요청결과<T>(waiter.Response.Select(항목 => 항목.ToObject<T>()).ToArray());
            }
            catch (Exception ex)
            {
                return new 요청결과<T>($"{request} Can not send request {ex.GetFullMessageRecursive()}");
            }
        }

        protected void 발송(방정식 값)
        {
            try
            {
                // Null members are left out of the JSON, matching the Json serializer used for
                // incoming messages.
                var jsonString = JsonConvert.SerializeObject(값, Formatting.Indented, new JsonSerializerSettings { NullValueHandling = NullValueHandling.Ignore });
                var outMessage = new MqttApplicationMessageBuilder().WithTopic(IN + 설정.ClientId).WithPayload(jsonString)
                    .Build();
                // The publish task is not awaited, so only synchronous failures such as
                // serialization, building or a null client reach this catch.
                client.PublishAsync(outMessage);
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex, CANNOT_BUILD_OUR_MQTT_MESSAGE, LoggingLevel.System, OBJECTICED);
            }
        }

        /// <summary>
        /// Passed as the waiter factory by the indicator history requests.
        /// </summary>
        protected static 응답대기자 프록시(long mid)
        {
            return new 응답자(mid);
        }

        private void 토픽구독()
        {
            var options = new MqttClientFactory().CreateSubscribeOptionsBuilder()
                .WithTopicFilter(OUT + 설정.ClientId, MqttQualityOfServiceLevel.AtMostOnce, false, false, MqttRetainHandling.SendAtSubscribe).Build();
            client.SubscribeAsync(options);
        }
    }
}
