namespace TradingPlatform.BusinessLayer;

public partial class StrategyInfo
{
    /// <summary>The version of the assembly the strategy class is in (a backtest result records it).</summary>
    public Version Version => this.Type?.Assembly.GetName().Version;
}
