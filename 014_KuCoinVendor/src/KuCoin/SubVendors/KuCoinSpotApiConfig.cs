/*
 * Configures the API for spot markets: it sets the spot subject names for trades, quotes and
 * snapshots and pages history at 1500 candles per request.
 */
namespace KuCoin.SubVendors
{
    class KuCoinSpotApiConfig : KuCoin.KuCoinApiConfig
    {
        public KuCoinSpotApiConfig(string apiKey, string apiSecretKey, string apiPassphrase)
            : base(apiKey, apiSecretKey, apiPassphrase)
        {
            LastTradeSubjectName = Strings.Symbols_Spot;
            QuoteSubjectName = Strings.Quote_Subject_Spot;
            SnapshotSubjectName = Strings.Snapshot_Subject_Spot;
            MaxCandlesCountPerRequest = 1500;
        }
    }
}
