namespace TradingPlatform.BusinessLayer;

public partial class Trade
{
    private PnLItem netPnl;

    /// <summary>The trade's P/L after fee: as the vendor gave it, else the gross P/L plus the fee (a fee is negative), in the gross P/L's asset.</summary>
    public PnLItem NetPnl
    {
        get
        {
            if (this.netPnl != null || this.GrossPnl == null)
                return this.netPnl;
            double fee = this.Fee != null && (this.Fee.AssetID == null || this.Fee.AssetID == this.GrossPnl.AssetID) && !double.IsNaN(this.Fee.Value) ? this.Fee.Value : 0d;
            return new PnLItem { AssetID = this.GrossPnl.AssetID, Asset = this.GrossPnl.Asset, Value = this.GrossPnl.Value + fee };
        }
        internal set => this.netPnl = value;
    }
}
