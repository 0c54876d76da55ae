// Stand-in for the TAI-PAN RTD client library (TPRAccess): the push feed of a session and its messages. The feed
// has its own connection to the RTD server; received messages wait in a queue for GetNextPushFeedMessage.
using System.Collections.Concurrent;
using System.Text.Json.Nodes;

namespace TPRAccess
{
    public class TPRPushFeed
    {
        private readonly string host;
        private readonly int port;
        private readonly string session;
        private readonly BlockingCollection<TPRPushFeedMessage> messages = new BlockingCollection<TPRPushFeedMessage>();
        private TPRLineConnection connection;
        private volatile bool connected;

        internal TPRPushFeed(string host, int port, string session)
        {
            this.host = host;
            this.port = port;
            this.session = session;
        }

        public bool Connected => connected;

        /// <summary>Opens the feed's connection and starts receiving; Connected tells whether it is up.</summary>
        public void ConnectFeed()
        {
            if (connected || messages.IsAddingCompleted)
                return;
            try
            {
                connection = new TPRLineConnection(host, port, 10000);
                connection.Request(new JsonObject { ["op"] = "feed", ["session"] = session });
                connected = true;
                messages.Add(new TPRPushFeedConnectionMessage(TPRPushFeedOnlineStatusTypes.Online));
                new Thread(Receive) { IsBackground = true, Name = "TPR push feed" }.Start();
            }
            catch (Exception)
            {
                connection?.Dispose();
                connection = null;
            }
        }

        public void DisconnectFeed()
        {
            connected = false;
            connection?.Dispose();
            messages.CompleteAdding();
        }

        public void SubscribeSymbol(int symbolNo) => Send("subscribe", symbolNo);

        public void UnsubscribeSymbol(int symbolNo) => Send("unsubscribe", symbolNo);

        /// <summary>Waits for the next message; null once the feed is disconnected and every message was taken.</summary>
        public TPRPushFeedMessage GetNextPushFeedMessage()
        {
            try
            {
                return messages.Take();
            }
            catch (InvalidOperationException)
            {
                return null;
            }
        }

        /// <summary>Hands a processed message back to the feed (this stand-in keeps no message pool).</summary>
        public void ReturnFeedMessage(TPRPushFeedMessage message)
        {
        }

        private void Send(string op, int symbolNo)
        {
            if (!connected)
                return;
            try
            {
                connection.Send(new JsonObject { ["op"] = op, ["symbolNo"] = symbolNo });
            }
            catch (Exception)
            {
                Lost();
            }
        }

        private void Receive()
        {
            try
            {
                JsonObject push;
                while ((push = connection.Receive()) != null)
                {
                    var message = TPRPushFeedMessage.Parse(push);
                    if (message != null)
                        messages.Add(message);
                }
            }
            catch (Exception)
            {
                // the connection ended
            }
            Lost();
        }

        private void Lost()
        {
            if (!connected)
                return;
            connected = false;
            try
            {
                messages.Add(new TPRPushFeedConnectionMessage(TPRPushFeedOnlineStatusTypes.Offline));
                messages.CompleteAdding();
            }
            catch (InvalidOperationException)
            {
            }
        }
    }

    public abstract class TPRPushFeedMessage
    {
        public abstract TPRPushFeedMessageTypes MessageType { get; }

        internal static TPRPushFeedMessage Parse(JsonObject push)
        {
            var symbolNo = push["symbolNo"]?.GetValue<int>() ?? 0;
            var tick = TPRProtocol.FromNode<TPRQuoteTick>(push["tick"]);
            switch ((string)push["push"])
            {
                case "QuoteTick":
                    return new TPRQuoteTickMessage { SymbolNo = symbolNo, QuoteType = TPRProtocol.FromNode<TPRQuoteTypes>(push["quoteType"]), QuoteTick = tick };
                case "MarketDepth":
                    return new TPRMarketDepthMessage { SymbolNo = symbolNo, QuoteType = TPRProtocol.FromNode<TPRQuoteTypes>(push["quoteType"]), QuoteTick = tick };
                case "Correction":
                    return new TPRCorrectionMessage { SymbolNo = symbolNo, QuoteCorrection = TPRProtocol.FromNode<TPRQuoteCorrectionTypes>(push["correction"]), CorrectedQuoteTick = tick };
                case "Connection":
                    return new TPRPushFeedConnectionMessage(TPRProtocol.FromNode<TPRPushFeedOnlineStatusTypes>(push["status"]));
                default:
                    return null;
            }
        }
    }

    public class TPRQuoteTickMessage : TPRPushFeedMessage
    {
        public override TPRPushFeedMessageTypes MessageType => TPRPushFeedMessageTypes.TPRPushFeedMessageTypeQuoteTick;
        public int SymbolNo { get; set; }
        public TPRQuoteTypes QuoteType { get; set; }
        public TPRQuoteTick QuoteTick { get; set; }
    }

    public class TPRMarketDepthMessage : TPRPushFeedMessage
    {
        public override TPRPushFeedMessageTypes MessageType => TPRPushFeedMessageTypes.TPRPushFeedMessageTypeMarketDepth;
        public int SymbolNo { get; set; }
        public TPRQuoteTypes QuoteType { get; set; }
        public TPRQuoteTick QuoteTick { get; set; }
    }

    public class TPRCorrectionMessage : TPRPushFeedMessage
    {
        public override TPRPushFeedMessageTypes MessageType => TPRPushFeedMessageTypes.TPRPushFeedMessageTypeQuoteCorrection;
        public int SymbolNo { get; set; }
        public TPRQuoteCorrectionTypes QuoteCorrection { get; set; }
        public TPRQuoteTick CorrectedQuoteTick { get; set; }
    }

    public class TPRPushFeedConnectionMessage : TPRPushFeedMessage
    {
        public TPRPushFeedConnectionMessage(TPRPushFeedOnlineStatusTypes status)
        {
            Status = status;
        }

        public override TPRPushFeedMessageTypes MessageType => TPRPushFeedMessageTypes.TPRPushFeedMessageTypeConnection;
        public TPRPushFeedOnlineStatusTypes Status { get; }
    }
}
