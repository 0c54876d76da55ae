/*
 * Configures the API for futures: it sets the futures subject names for trades, quotes and
 * snapshots and pages history at 200 candles per request.
 */
namespace KuCoin.SubVendors
{
    class KuCoinFuturesApiConfig : KuCoin.KuCoinApiConfig
    {
        public KuCoinFuturesApiConfig(string apiKey, string apiSecretKey, string apiPassphrase)
            : base(apiKey, apiSecretKey, apiPassphrase)
        {
            LastTradeSubjectName = Strings.LastTrade_Subject_Futures;
            QuoteSubjectName = Strings.Quote_Subject_Futures;
            SnapshotSubjectName = Strings.Snapshot_Subject_Futures;
            MaxCandlesCountPerRequest = 200;
        }
    }
}
