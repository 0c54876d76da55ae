namespace TradingPlatform.BusinessLayer;

public partial struct Period : IComparable
{
    /// <summary>Compares with another period by length (a drop-down item's value); anything else sorts after.</summary>
    public int CompareTo(object obj) => obj is Period other ? this.CompareTo(other) : 1;
}
