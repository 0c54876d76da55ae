/*
 * Holds the KuCoin REST and websocket endpoint strings, the subject names, a candle request limit
 * and broker info.
 */
namespace KuCoin
{
    internal class KuCoinSettings
    {
        private string restApi;
        private string userApiWebsocket;
        private string marketDataWebsocket;
        private string lastTradeSubjectName;
        private string quoteSubjectName;
        private string snapshotSubjectName;
        private int maxCandlesCountPerRequest;
        private readonly KuCoinBrokerInfo brokerInfo;

        /// <summary>
        /// The three endpoint properties have private setters, so only the constructor sets them;
        /// the subject names and candle limit below stay writable after construction.
        /// </summary>
        internal string RestAPI
        {
            get { return this.restApi; }
            private set { this.restApi = value; }
        }
        internal string UserApiWebsoket
        {
            get { return this.userApiWebsocket; }
            private set { this.userApiWebsocket = value; }
        }
        internal string MarketDataWebsoket
        {
            get { return this.marketDataWebsocket; }
            private set { this.marketDataWebsocket = value; }
        }
        internal string LastTradeSubjectName
        {
            get { return this.lastTradeSubjectName; }
            set { this.lastTradeSubjectName = value; }
        }
        internal string QuoteSubjectName
        {
            get { return this.quoteSubjectName; }
            set { this.quoteSubjectName = value; }
        }
        internal string SnapshotSubjectName
        {
            get { return this.snapshotSubjectName; }
            set { this.snapshotSubjectName = value; }
        }
        internal int MaxCandlesCountPerRequest
        {
            get { return this.maxCandlesCountPerRequest; }
            set { this.maxCandlesCountPerRequest = value; }
        }

        /// <summary>
        /// Init-only, so it can be set only in an object initializer and is read-only afterwards.
        /// </summary>
        public KuCoinBrokerInfo BrokerInfo
        {
            get { return this.brokerInfo; }
            init { this.brokerInfo = value; }
        }


        /// <summary>
        /// Only the endpoints are set here. The subject names stay null and the candle limit stays
        /// zero until assigned, and BrokerInfo stays null unless an initializer sets it.
        /// </summary>
        public KuCoinSettings(string KucoinRestAPI, string KucoinUserApiWebsocket, string KucoinMarketDataWebsocket)
        {
            this.RestAPI = KucoinRestAPI;
            this.UserApiWebsoket = KucoinUserApiWebsocket;
            this.MarketDataWebsoket = KucoinMarketDataWebsocket;
        }

    }
}
