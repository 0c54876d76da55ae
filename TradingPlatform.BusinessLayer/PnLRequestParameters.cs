namespace TradingPlatform.BusinessLayer;

/// <summary>What to compute the profit and loss of: a position or a hypothetical trade of a symbol.</summary>
public partial class PnLRequestParameters
{
    public Account Account { get; set; }
    public Symbol Symbol { get; set; }
    public string PositionId { get; set; }
    public double Quantity { get; set; }
    public Side Side { get; set; }
    public double OpenPrice { get; set; }
    public double ClosePrice { get; set; }
}
