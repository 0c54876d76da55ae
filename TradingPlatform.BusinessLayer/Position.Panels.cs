namespace TradingPlatform.BusinessLayer;

public partial class Position
{
    /// <summary>
    /// The position's profit in its quoting currency at the price it would close at now (bid for a long, ask for a short,
    /// else the last): price difference × quantity × lot size; null while the symbol has no price.
    /// </summary>
    public PnLItem GrossPnL
    {
        get
        {
            if (this.Symbol == null)
                return null;
            double closePrice = this.Side == Side.Buy ? this.Symbol.Bid : this.Symbol.Ask;
            if (double.IsNaN(closePrice))
                closePrice = this.Symbol.Last;
            if (double.IsNaN(closePrice))
                return null;
            double sign = this.Side == Side.Buy ? 1 : -1;
            return new PnLItem { AssetID = this.Symbol.QuotingCurrency?.Id, Value = sign * (closePrice - this.OpenPrice) * this.Quantity * this.Symbol.LotSize };
        }
    }
}
