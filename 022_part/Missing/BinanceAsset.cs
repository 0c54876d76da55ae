namespace BinanceAPI.Models.MarketData;

/// <summary>An asset of the exchange info: its name and precision (built from the symbols' base and quote assets).</summary>
internal class BinanceAsset
{
    public string Name { get; set; }

    public int Precision { get; set; }

    /// <summary>Compares assets by name only.</summary>
    public static IEqualityComparer<BinanceAsset> NameEqualityComparer { get; } = new NameComparer();

    private sealed class NameComparer : IEqualityComparer<BinanceAsset>
    {
        public bool Equals(BinanceAsset x, BinanceAsset y) => string.Equals(x?.Name, y?.Name);

        public int GetHashCode(BinanceAsset obj) => obj?.Name?.GetHashCode() ?? 0;
    }
}
