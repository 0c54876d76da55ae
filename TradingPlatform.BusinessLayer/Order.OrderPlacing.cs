namespace TradingPlatform.BusinessLayer;

public partial class Order : IOrder
{
    public string GroupId { get; private set; }

    /// <summary>Working orders carry no trail offset of their own here.</summary>
    public double TrailOffset => double.NaN;

    /// <summary>The order's type among those its connection allows.</summary>
    public OrderType OrderType => this.Connection?.OrderTypes.FirstOrDefault(t => t.Id == this.OrderTypeId);

    /// <summary>Cancels the order through its connection.</summary>
    public TradingOperationResult Cancel(string sendingSource = null)
        => Core.Instance.CancelOrder(new CancelOrderRequestParameters { Order = this, SendingSource = sendingSource });
}
