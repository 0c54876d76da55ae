using ProtoBuf;

namespace TradingPlatform.BusinessLayer.Integration;

/// <summary>An order in the book, new or changed.</summary>
[ProtoContract]
[ProtoInclude(100, typeof(MessageOrderHistory))]
public partial class MessageOpenOrder : Message
{
    [ProtoMember(1)]
    public string SymbolId { get; set; }
    [ProtoMember(2)]
    public string OrderId { get; set; }
    [ProtoMember(3)]
    public string AccountId { get; set; }
    [ProtoMember(4)]
    public string OrderTypeId { get; set; }
    [ProtoMember(5)]
    public Side Side { get; set; }
    [ProtoMember(6)]
    public double Price { get; set; } = double.NaN;
    [ProtoMember(7)]
    public double TriggerPrice { get; set; } = double.NaN;
    [ProtoMember(8)]
    public double TotalQuantity { get; set; }
    [ProtoMember(9)]
    public double FilledQuantity { get; set; }
    [ProtoMember(10)]
    public double AverageFillPrice { get; set; } = double.NaN;
    [ProtoMember(11)]
    public TimeInForce TimeInForce { get; set; }
    [ProtoMember(12)]
    public OrderStatus Status { get; set; }
    [ProtoMember(13)]
    public string OriginalStatus { get; set; }
    [ProtoMember(14)]
    public DateTime LastUpdateTime { get; set; }
    [ProtoMember(15)]
    public DateTime ExpirationTime { get; set; }
    [ProtoMember(16)]
    public string PositionId { get; set; }
    [ProtoMember(17)]
    public string Comment { get; set; }

    /// <summary>The server's remarks on this state of the order.</summary>
    public string Remarks { get; set; }
    [ProtoMember(18)]
    public string GroupId { get; set; }

    public MessageOpenOrder()
    { }

    public MessageOpenOrder(string symbolId)
    {
        this.SymbolId = symbolId;
    }

    /// <summary>A copy of another order message.</summary>
    public MessageOpenOrder(MessageOpenOrder other)
    {
        if (other == null)
            return;
        this.SymbolId = other.SymbolId;
        this.OrderId = other.OrderId;
        this.AccountId = other.AccountId;
        this.OrderTypeId = other.OrderTypeId;
        this.Side = other.Side;
        this.Price = other.Price;
        this.TriggerPrice = other.TriggerPrice;
        this.TotalQuantity = other.TotalQuantity;
        this.FilledQuantity = other.FilledQuantity;
        this.AverageFillPrice = other.AverageFillPrice;
        this.TimeInForce = other.TimeInForce;
        this.Status = other.Status;
        this.OriginalStatus = other.OriginalStatus;
        this.LastUpdateTime = other.LastUpdateTime;
        this.ExpirationTime = other.ExpirationTime;
        this.PositionId = other.PositionId;
        this.Comment = other.Comment;
        this.GroupId = other.GroupId;
    }
}
