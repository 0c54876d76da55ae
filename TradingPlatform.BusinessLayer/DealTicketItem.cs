namespace TradingPlatform.BusinessLayer;

/// <summary>One labelled line of a deal ticket (request id, status, an order type's offset...), shown by the deal-ticket
/// windows in their sort order.</summary>
public class DealTicketItem
{
    public DealTicketItem(string key, object value, int sortIndex = 0)
    {
        this.Key = key;
        this.Value = value;
        this.SortIndex = sortIndex;
    }

    public string Key { get; }
    public object Value { get; }
    public int SortIndex { get; }

    /// <summary>The value as shown: a text as it is, anything else in its own text form.</summary>
    public string FormattedValue => this.Value as string ?? this.Value?.ToString() ?? string.Empty;
}
