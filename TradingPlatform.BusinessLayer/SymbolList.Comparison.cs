namespace TradingPlatform.BusinessLayer;

/// <summary>Lists order by name (a drop-down item holds the list as its comparable value).</summary>
public partial class SymbolList : IComparable
{
    public int CompareTo(object obj) => obj is SymbolList other ? string.Compare(this.Name, other.Name, StringComparison.Ordinal) : 1;
}
