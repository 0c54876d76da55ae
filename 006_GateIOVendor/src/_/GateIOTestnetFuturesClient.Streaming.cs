/*
 * Holds the client's shared state and its socket-side operations. The constructor sets the REST
 * endpoint, serializer, shared HttpClient and contract provider, and creates 낡냑 from the
 * endpoint's futures websocket address. Connecting calls 낡냑, loads contracts over REST when that
 * reports success, and then sends a signed login. Subscriptions are kept per GateIOInstrumentId so
 * the ticker channel is requested alongside every other type, and an entry is dropped once its
 * SubscriptionsCount falls to zero.
 */
using System;
using System.Net.Http;
using System.Text;
using System.Threading;
using Newtonsoft.Json;

namespace 냎
{
    internal partial class GateIOTestnetFuturesClient
    {
        private readonly string apiKey;
        private readonly string apiSecret;
        protected readonly 냎냷 낡냢;
        private readonly JsonSerializer serializer;
        private readonly HttpClient httpClient;
        protected readonly 냎냲 낡냑;
        private readonly 냎냊<낰.낰냚> contractsProvider;
        /// <summary>
        /// Used by the connect method as a fallback for Message whenever no other error was
        /// reported; written through the protected LastErrorMessage setter.
        /// </summary>
        private string lastErrorMessage;
        /// <summary>
        /// Keyed by Instrument.GateIOInstrumentId; each value tracks which subscription types have
        /// been passed for that instrument.
        /// </summary>
        private System.Collections.Generic.Dictionary<string, 낰.낰낿> subscriptions;
        private object syncRoot;

        public event Action<낰.낰넏> OrderUpdated;

        internal 냎냊<낰.낰냚> ContractsProvider => contractsProvider;

        internal virtual bool IsConnected => 낡냑.State == WebSocket4Net.WebSocketState.Open;

        internal virtual TimeSpan Ping => 낡냑.RoundTripTime;

        public string LastErrorMessage
        {
            get => lastErrorMessage;
            protected set => lastErrorMessage = value;
        }

        public event 냎낹 StateChanged;
        public event 냎낯 AccountChanged;
        public event 냎내 PositionChanged;
        public event 냎낪 TradeChanged;
        public event Action<string> MessageReceived;

        public GateIOTestnetFuturesClient(string key, string secret, 냎냷 endpoint)
        {
            this.apiKey = key;
            this.apiSecret = secret;
            this.serializer = new();
            this.낡냢 = endpoint;
            this.httpClient = new();
            this.serializer = new();
            this.contractsProvider = new();
            this.subscriptions = new();
            this.syncRoot = new();
            // This line reads 낡냢, so the endpoint must be assigned before it, as it is above.
            this.낡냑 = new(this.낡냢.TestNetFuturesWebsoketEndpoint, GateIOVendor.API.Websocket.GateIOWebsocketType.Futures, true);
        }

        /// <summary>
        /// Returns true only when 낡냑 reports connected and Message ends up empty. Login runs
        /// whether or not the connection succeeded, and LastErrorMessage fills Message both before
        /// and after it whenever no other message was set.
        /// </summary>
        internal virtual bool 낿(CancellationToken CancellationToken, out string Message)
        {
            var connected = 낡냑.낿(CancellationToken, out Message);
            if (string.IsNullOrEmpty(Message) && !string.IsNullOrEmpty(this.LastErrorMessage))
            {
                Message = this.LastErrorMessage;
            }
            if (connected)
            {
                this.LoadContracts(CancellationToken, out Message);
            }
            this.Login(CancellationToken);
            if (string.IsNullOrEmpty(Message) && !string.IsNullOrEmpty(this.LastErrorMessage))
            {
                Message = this.LastErrorMessage;
            }
            return connected && string.IsNullOrEmpty(Message);
        }

        internal virtual void 낿()
        {
            // Local records are cleared before 낡냑.낿() is called, so the next Subscribe sends every
            // channel again.
            subscriptions.Clear();
            낡냑.낿();
        }

        public void 낿(낰.낰냚 Instrument)
        {
            this.Subscribe(Instrument, GateIOVendor.API.GateIOSubscriptionType.Last);
        }
        public void 낒(낰.낰냚 Instrument)
        {
            this.Unsubscribe(Instrument, GateIOVendor.API.GateIOSubscriptionType.Last);
        }
        public void 낭(낰.낰냚 Instrument)
        {
            this.Subscribe(Instrument, GateIOVendor.API.GateIOSubscriptionType.Quote);
        }
        public void 넌(낰.낰냚 Instrument)
        {
            this.Unsubscribe(Instrument, GateIOVendor.API.GateIOSubscriptionType.Quote);
        }
        public void 냶(낰.낰냚 Instrument)
        {
            this.Subscribe(Instrument, GateIOVendor.API.GateIOSubscriptionType.Level2);
        }
        public void 냎(낰.낰냚 Instrument)
        {
            this.Unsubscribe(Instrument, GateIOVendor.API.GateIOSubscriptionType.Level2);
        }
        public void 낰(낰.낰냚 Instrument)
        {
            this.Subscribe(Instrument, GateIOVendor.API.GateIOSubscriptionType.Mark);
        }
        public void 낣(낰.낰냚 Instrument)
        {
            this.Unsubscribe(Instrument, GateIOVendor.API.GateIOSubscriptionType.Mark);
        }
        /// <summary>
        /// Creates the instrument's entry on first use. It then checks Ticker with the entry's 낭
        /// and, if that returns false, adds it with 낿 and sends its channel through 낡냑, before
        /// handling the requested type the same way. A type the channel mapper does not know still
        /// reaches the entry's 낿, but nothing is sent to 낡냑.
        /// </summary>
        private void Subscribe(낰.낰냚 Instrument, GateIOVendor.API.GateIOSubscriptionType Type)
        {
            if (!this.subscriptions.TryGetValue(Instrument.GateIOInstrumentId, out var subscription))
            {
                this.subscriptions[Instrument.GateIOInstrumentId] = subscription = new(Instrument);
            }
            if (!subscription.낭(GateIOVendor.API.GateIOSubscriptionType.Ticker))
            {
                subscription.낿(GateIOVendor.API.GateIOSubscriptionType.Ticker);
                if (this.낿(Instrument, GateIOVendor.API.GateIOSubscriptionType.Ticker, out var tickerChannel))
                {
                    낡냑.낿(subscription.낕낔.Name, tickerChannel);
                }
            }
            if (!subscription.낭(Type))
            {
                subscription.낿(Type);
                if (this.낿(Instrument, Type, out var channel))
                {
                    낡냑.낿(subscription.낕낔.Name, channel);
                }
            }
        }
        /// <summary>
        /// Besides the requested type, this also removes Ticker and sends its channel to 낡냑.낒, so
        /// unsubscribing any type drops the instrument's ticker channel as well. A type is removed
        /// only when the mapper yields a channel for it, and the whole entry goes once
        /// SubscriptionsCount reaches zero.
        /// </summary>
        private void Unsubscribe(낰.낰냚 Instrument, GateIOVendor.API.GateIOSubscriptionType Type)
        {
            if (!this.subscriptions.TryGetValue(Instrument.GateIOInstrumentId, out var subscription))
            {
                return;
            }
            if (subscription.낭(GateIOVendor.API.GateIOSubscriptionType.Ticker) && this.낿(Instrument, GateIOVendor.API.GateIOSubscriptionType.Ticker, out var tickerChannel))
            {
                subscription.낒(GateIOVendor.API.GateIOSubscriptionType.Ticker);
                 낡냑.낒(subscription.낕낔.Name, tickerChannel);
            }
            if (subscription.낭(Type) && this.낿(Instrument, Type, out var channel))
            {
                subscription.낒(Type);
                 낡냑.낒(subscription.낕낔.Name, channel);
            }
            if (subscription.SubscriptionsCount == 0)
            {
                this.subscriptions.Remove(Instrument.GateIOInstrumentId);
            }
        }

        /// <summary>
        /// Signs a payload made of fixed parts plus the current Unix seconds with HMAC-SHA512 keyed
        /// by apiSecret, formats each hash byte with a.ac.냛(), and sends the result together with
        /// apiKey through 낡냑.낒. The request's Time is read from the clock separately from the
        /// payload.
        /// </summary>
        private void Login(CancellationToken cancellationToken)
        {
            var payload = $"{a.ac.냷()}{a.ac.냌()}{a.ac.냊()}{DateTimeOffset.Now.ToUnixTimeSeconds()}";
            var payloadBytes = System.Text.Encoding.UTF8.GetBytes(payload);
            var signature = string.Empty;
            using (var hmac = new System.Security.Cryptography.HMACSHA512(System.Text.Encoding.UTF8.GetBytes(this.apiSecret)))
            {
                var hash = hmac.ComputeHash(payloadBytes);
                var builder = new StringBuilder(hash.Length * 2);
                foreach (var value in hash)
                {
                    builder.AppendFormat(a.ac.냛(), value);
                }
                signature = builder.ToString();
            }
            var auth = new 냎낞(a.ac.낧(), apiKey, signature);
            var request = new 낰.낰낵(auth)
            {
                Time = DateTimeOffset.Now.ToUnixTimeSeconds(),
                Channel = a.ac.냌(),
                Playload = new string[]
                    {
                        a.ac.냲()
                    }
            };
            this.낡냑.낒(request);
        }
    }
}
