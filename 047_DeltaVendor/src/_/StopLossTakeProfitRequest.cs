/*
 * Collects a stop loss and a take profit for one symbol, each a TriggerOrder created on first use.
 * The setters assign only the trigger price and a market order type, so TrailAmount stays zero and
 * a leg whose setter is never called stays null.
 */
namespace 냶;
internal sealed class StopLossTakeProfitRequest
{
    private readonly IDeltaSymbol symbol;
    private StopLossTakeProfitRequest.TriggerOrder stopLoss;
    private StopLossTakeProfitRequest.TriggerOrder takeProfit;
    public IDeltaSymbol Symbol => symbol;
    public StopLossTakeProfitRequest.TriggerOrder StopLoss
    {
        get => stopLoss;
        private set => stopLoss = value;
    }
    public StopLossTakeProfitRequest.TriggerOrder TakeProfit
    {
        get => takeProfit;
        private set => takeProfit = value;
    }
    public StopLossTakeProfitRequest(IDeltaSymbol symbol)
    {
        this.symbol = symbol;
    }

    internal void SetStopLoss(double price)
    {
        // Later calls reuse the same object, so SetStopLoss(100) then SetStopLoss(95) leaves one
        // stop loss at 95.
        StopLoss ??= new StopLossTakeProfitRequest.TriggerOrder();

        StopLoss.StopPrice = price;
        StopLoss.OrderType = DeltaOrderType.MarketOrder;
    }
    internal void SetTakeProfit(double price)
    {
        TakeProfit ??= new StopLossTakeProfitRequest.TriggerOrder();

        TakeProfit.StopPrice = price;
        TakeProfit.OrderType = DeltaOrderType.MarketOrder;
    }

    /// <summary>
    /// Fields start at zero and at the enum's default value until assigned.
    /// </summary>
    internal class TriggerOrder
    {
        private DeltaOrderType orderType;
        private double stopPrice;
        private double trailAmount;
        public DeltaOrderType OrderType { get => orderType; set => orderType = value; }
        public double StopPrice { get => stopPrice; set => stopPrice = value; }
        public double TrailAmount { get => trailAmount; set => trailAmount = value; }
    }
}
