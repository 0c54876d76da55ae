namespace TradingPlatform.BusinessLayer;

public partial class VariableTick
{
    /// <summary>Whether the price lies in this step's band [LowPrice, HighPrice).</summary>
    public bool CheckPrice(double price) => price >= this.LowPrice && price < this.HighPrice;
}
