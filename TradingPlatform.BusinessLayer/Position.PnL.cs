namespace TradingPlatform.BusinessLayer;

public partial class Position
{
    /// <summary>The position's profit before fees at the price it would close at now, in the quoting currency (null
    /// while the symbol has no price).</summary>
    public PnLItem GrossPnL => this.CalculatePnL()?.GrossPnL;

    /// <summary>The position's profit after fees at the price it would close at now (null while there is no price).</summary>
    public PnLItem NetPnL => this.CalculatePnL()?.NetPnL;

    private PnL CalculatePnL()
    {
        if (this.Symbol == null)
            return null;
        double closePrice = this.Side == Side.Buy ? this.Symbol.Bid : this.Symbol.Ask;
        if (double.IsNaN(closePrice) || closePrice <= 0)
            closePrice = this.Symbol.Last;
        if (double.IsNaN(closePrice) || closePrice <= 0)
            return null;

        var pnl = Core.Instance.CalculatePnL(new PnLRequestParameters
        {
            Account = this.Account,
            Symbol = this.Symbol,
            PositionId = this.Id,
            Quantity = this.Quantity,
            Side = this.Side,
            OpenPrice = this.OpenPrice,
            ClosePrice = closePrice
        });
        foreach (var item in new[] { pnl?.GrossPnL, pnl?.NetPnL })
            if (item != null && item.Asset == null)
                item.Asset = this.Symbol.QuotingCurrency != null && item.AssetID == this.Symbol.QuotingCurrency.Id ? this.Symbol.QuotingCurrency : new Asset(item.AssetID);
        return pnl;
    }
}
