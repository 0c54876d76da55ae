using TradingPlatform.BusinessLayer.Integration;

namespace TradingPlatform.BusinessLayer;

/// <summary>What the positions panel shows of a position: its brackets, current price, fee, swaps, liquidation price.</summary>
public partial class Position : IUniqueID
{
    /// <summary>The price the vendor says the position is liquidated at (NaN: none given).</summary>
    public double LiquidationPrice { get; private set; } = double.NaN;

    /// <summary>The price the position would close at now: the bid for a long, the ask for a short, else the last price.</summary>
    public double CurrentPrice
    {
        get
        {
            if (this.Symbol == null)
                return double.NaN;
            double price = this.Side == Side.Buy ? this.Symbol.Bid : this.Symbol.Ask;
            return double.IsNaN(price) || price <= 0 ? this.Symbol.Last : price;
        }
    }

    /// <summary>The working stop order that closes this position (a stop, stop-limit or trailing stop on the other side).</summary>
    public Order StopLoss => this.FindClosingOrder(b => b is OrderTypeBehavior.Stop or OrderTypeBehavior.StopLimit or OrderTypeBehavior.TrailingStop);

    /// <summary>The working limit order that closes this position.</summary>
    public Order TakeProfit => this.FindClosingOrder(b => b == OrderTypeBehavior.Limit);

    /// <summary>Extra facts of the position as the vendor names them (its product code…), null where it gives none.</summary>
    public AdditionalInfoCollection AdditionalInfo { get; private set; }

    public PnLItem Fee => this.CalculatePnL()?.Fee;

    public PnLItem Swaps => this.CalculatePnL()?.Swaps;

    private void ApplyDetails(MessageOpenPosition message)
    {
        this.LiquidationPrice = message.LiquidationPrice;
        this.AdditionalInfo = message.AdditionalInfoItems is { Count: > 0 } items ? new AdditionalInfoCollection(items.ToArray()) : null;
    }

    private Order FindClosingOrder(Func<OrderTypeBehavior, bool> behavior)
        => this.Connection?.BusinessObjects.Orders.FirstOrDefault(o =>
            o.PositionId == this.Id && o.Side != this.Side && o.OrderType is { } type && behavior(type.Behavior));
}
