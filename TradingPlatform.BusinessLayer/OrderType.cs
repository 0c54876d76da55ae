namespace TradingPlatform.BusinessLayer;

/// <summary>An order type a vendor allows: its id, name, behaviour and the times in force it takes.</summary>
public abstract partial class OrderType
{
    public const string Market = "Market";
    public const string Limit = "Limit";
    public const string Stop = "Stop";
    public const string StopLimit = "Stop Limit";
    public const string TrailingStop = "Trailing Stop";

    public virtual string Id => this.Name;
    public abstract string Name { get; }
    public abstract OrderTypeBehavior Behavior { get; }
    public TimeInForce[] AllowedTifs { get; }
    public string ConnectionId { get; internal set; }

    protected OrderType(params TimeInForce[] allowedTifs)
    {
        this.AllowedTifs = allowedTifs ?? Array.Empty<TimeInForce>();
    }

    public override string ToString() => this.Name;
}
