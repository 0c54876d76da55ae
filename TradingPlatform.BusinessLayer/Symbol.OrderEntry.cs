using TradingPlatform.BusinessLayer.Integration;

namespace TradingPlatform.BusinessLayer;

public partial class Symbol
{
    /// <summary>Every order type the symbol's connection allows.</summary>
    public IList<OrderType> GetAlowedOrderTypes() => this.GetAlowedOrderTypes(OrderTypeUsage.All);

    /// <summary>The margin an order would take, as the vendor of the symbol's connection tells it (null where it doesn't).</summary>
    public MarginInfo GetMarginInfo(OrderRequestParameters parameters) => this.Connection?.Vendor?.GetMarginInfo(parameters);

    /// <summary>Whether the account may trade the symbol: the connection's "Allow trading" rule.</summary>
    public bool IsTradingAllowed(Account account)
        => Core.Instance.RulesManager.IsAllowed("Allow trading", account, this).Status == TradingOperationStatus.Success;

    /// <summary>The price move from the open price to the current one in the position's favour (points: price units).</summary>
    public double CalculatePoints(Side side, double currentPrice, double openPrice)
        => double.IsNaN(currentPrice) || double.IsNaN(openPrice) ? double.NaN : (currentPrice - openPrice) * (side == Side.Buy ? 1 : -1);
}
