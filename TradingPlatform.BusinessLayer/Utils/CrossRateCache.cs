using System.Collections.Concurrent;

namespace TradingPlatform.BusinessLayer.Utils;

/// <summary>
/// The latest prices of asset pairs, to value one asset in another: directly (base in quote), by the inverse pair, or
/// through one intermediate asset.
/// </summary>
public sealed partial class CrossRateCache
{
    private readonly ConcurrentDictionary<(string from, string to), double> prices = new();

    /// <summary>Takes the latest price of one base asset in a quote asset.</summary>
    public void ProcessPrice(string baseAsset, string quoteAsset, double price)
    {
        if (string.IsNullOrEmpty(baseAsset) || string.IsNullOrEmpty(quoteAsset) || double.IsNaN(price) || price <= 0)
            return;
        this.prices[(baseAsset, quoteAsset)] = price;
    }

    /// <summary>The price of one unit of the first asset in the second (1 for the same asset).</summary>
    public bool TryGetCrossRate(string from, string to, out double rate)
    {
        rate = double.NaN;
        if (string.IsNullOrEmpty(from) || string.IsNullOrEmpty(to))
            return false;
        if (from == to)
        {
            rate = 1;
            return true;
        }
        if (this.TryGetDirect(from, to, out rate))
            return true;

        foreach (var pair in this.prices.Keys.Where(k => k.from == from || k.to == from))
        {
            string middle = pair.from == from ? pair.to : pair.from;
            if (this.TryGetDirect(from, middle, out double first) && this.TryGetDirect(middle, to, out double second))
            {
                rate = first * second;
                return true;
            }
        }

        rate = double.NaN;
        return false;
    }

    private bool TryGetDirect(string from, string to, out double rate)
    {
        if (this.prices.TryGetValue((from, to), out rate))
            return true;
        if (this.prices.TryGetValue((to, from), out double inverse) && inverse > 0)
        {
            rate = 1 / inverse;
            return true;
        }
        rate = double.NaN;
        return false;
    }
}
