namespace TradingPlatform.BusinessLayer;

public partial class OrderHistory : IOrder
{
    public double RemainingQuantity => this.TotalQuantity - this.FilledQuantity;
    public string GroupId => this.message.GroupId;
    public string PositionId => this.message.PositionId;
    public double TrailOffset => double.NaN;
    public string ConnectionId => this.Symbol?.ConnectionId ?? this.Account?.ConnectionId;
    public OrderType OrderType => this.Symbol?.Connection?.OrderTypes.FirstOrDefault(t => t.Id == this.OrderTypeId);

    public override string ToString() => $"{this.Id} {this.Status} {this.Side} {this.TotalQuantity} {this.Symbol}";
}
