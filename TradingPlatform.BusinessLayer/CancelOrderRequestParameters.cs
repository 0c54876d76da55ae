namespace TradingPlatform.BusinessLayer;

/// <summary>A request to cancel a working order.</summary>
public partial class CancelOrderRequestParameters : TradingRequestParameters
{
    private string orderId;

    public override RequestType Type => RequestType.CancelOrder;

    public Order Order { get; set; }

    public string OrderId
    {
        get => this.Order?.Id ?? this.orderId;
        set => this.orderId = value;
    }
}
