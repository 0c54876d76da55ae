namespace TradingPlatform.BusinessLayer;

/// <summary>An exchange as a drop-down item's comparable value (046's sessions manager), in the order of CompareTo(Exchange).</summary>
public partial class Exchange : IComparable
{
    int IComparable.CompareTo(object obj) => this.CompareTo(obj as Exchange);
}
