namespace TradingPlatform.BusinessLayer;

/// <summary>A plain amount of one asset in a profit-and-loss breakdown.</summary>
public class PnLItemBasic : PnLItem
{
}
