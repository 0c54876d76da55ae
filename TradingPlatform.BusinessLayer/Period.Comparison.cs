namespace TradingPlatform.BusinessLayer;

/// <summary>A period as a drop-down item's comparable value: ordered as <see cref="CompareTo(Period)"/>.</summary>
public partial struct Period : IComparable
{
    public int CompareTo(object obj) => obj is Period other ? this.CompareTo(other) : 1;
}
