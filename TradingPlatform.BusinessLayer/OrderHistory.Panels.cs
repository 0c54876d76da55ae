namespace TradingPlatform.BusinessLayer;

/// <summary>The order-history fields the orders history panel shows.</summary>
public partial class OrderHistory
{
    public DateTime ExpirationTime => this.message.ExpirationTime;
    public string OriginalStatus => this.message.OriginalStatus;
    public string Comment => this.message.Comment;
    public double AverageFillPrice => this.message.AverageFillPrice;

    /// <summary>The vendor's extra fields as "id: value" pairs, or null where there are none.</summary>
    public string AdditionalInfo => this.message.AdditionalInfoItems is { Count: > 0 } items ? string.Join("; ", items) : null;
}
