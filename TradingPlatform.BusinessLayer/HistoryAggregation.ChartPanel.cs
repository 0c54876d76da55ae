namespace TradingPlatform.BusinessLayer;

// 046's chart panel: aggregations stand as combo values (ComboItem takes an IComparable); the time frame
// screen finds the type item of a favourite aggregation by CompareTo == 0, i.e. by its kind (Name).
public abstract partial class HistoryAggregation : IComparable
{
    public int CompareTo(object obj) => obj is HistoryAggregation other
        ? string.CompareOrdinal(this.Name, other.Name)
        : 1;
}
