namespace TradingPlatform.BusinessLayer;

/// <summary>A strategy class the registry found.</summary>
public partial class StrategyInfo : ScriptInfo
{
    public StrategyInfo(Type type, string name)
        : base(type, name)
    { }
}
