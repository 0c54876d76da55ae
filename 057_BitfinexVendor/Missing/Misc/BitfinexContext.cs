// The vendor's state of one connection (BitfinexVendor.Misc.BitfinexContext, "Context"), absent from the repository:
// written from BitfinexMarketDataVendor's uses. Maps read by the stream thread and written by the status refresh are
// concurrent.
using System.Collections.Concurrent;
using Bitfinex.API.Models;

namespace BitfinexVendor.Misc
{
    internal class BitfinexContext
    {
        private const string DERIVATIVE_ASSET_SUFFIX = "F0";
        private const int MAX_PRICE_DECIMALS = 8;

        /// <summary>Asset id to its label (e.g. "BTC" - "Bitcoin").</summary>
        public Dictionary<string, string> AssetLabels { get; } = new();

        /// <summary>Symbol details by symbol id (SymbolKeyPrefix + pair).</summary>
        public Dictionary<string, BitfinexSymbolDetails> Symbols { get; } = new();

        /// <summary>Pairs (without prefix) that are perpetual derivatives.</summary>
        public HashSet<string> Derivatives { get; } = new();

        /// <summary>The latest status of each derivative, by its full key.</summary>
        public ConcurrentDictionary<string, BitfinexDerivativeStatus> DerivativeStatusMap { get; } = new();

        /// <summary>Time (ticks) of the last quote or trade sent per symbol.</summary>
        public ConcurrentDictionary<string, long> LastTradeTimes { get; } = new();

        /// <summary>The latest tickers by symbol id.</summary>
        public ConcurrentDictionary<string, BitfinexTicker> Tickers { get; } = new();

        public void UpdateTickers(IEnumerable<BitfinexTicker> tickers)
        {
            foreach (var ticker in tickers)
                Tickers[ticker.Pair] = ticker;
        }

        /// <summary>
        /// Decimals of the pair's price: the exchange gives prices with PricePrecision significant digits, so the
        /// decimals are those left after the integer digits of the last price (at most 8).
        /// </summary>
        public int GetSymbolPrecision(string pair)
        {
            var id = Localization.SymbolKeyPrefix + pair;
            if (!Symbols.TryGetValue(id, out var details))
                return MAX_PRICE_DECIMALS;

            var precision = details.PricePrecision;
            if (Tickers.TryGetValue(id, out var ticker) && ticker.LastPrice > 0)
                precision -= (int)Math.Floor(Math.Log10((double)ticker.LastPrice)) + 1;

            return Math.Clamp(precision, 0, MAX_PRICE_DECIMALS);
        }

        /// <summary>Splits a pair into its assets: "BTCUSD" (three letters each) or "BTCF0:USTF0".</summary>
        public static bool TryParseAssets(string pair, out string leftAssetId, out string rightAssetId)
        {
            leftAssetId = rightAssetId = null;
            if (string.IsNullOrEmpty(pair))
                return false;

            var colon = pair.IndexOf(':');
            if (colon > 0 && colon < pair.Length - 1)
            {
                leftAssetId = pair[..colon];
                rightAssetId = pair[(colon + 1)..];
                return true;
            }

            if (colon >= 0 || pair.Length != 6)
                return false;

            leftAssetId = pair[..3];
            rightAssetId = pair[3..];
            return true;
        }

        /// <summary>The asset's name: a derivative asset ("BTCF0") without its suffix.</summary>
        public static string GetAssetName(string assetId)
            => assetId.Length > DERIVATIVE_ASSET_SUFFIX.Length && assetId.EndsWith(DERIVATIVE_ASSET_SUFFIX)
                ? assetId[..^DERIVATIVE_ASSET_SUFFIX.Length]
                : assetId;
    }
}
