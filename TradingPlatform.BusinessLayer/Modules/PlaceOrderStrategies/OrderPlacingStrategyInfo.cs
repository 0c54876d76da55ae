namespace TradingPlatform.BusinessLayer.Modules.PlaceOrderStrategies;

/// <summary>An order-placing strategy class the registry found.</summary>
public partial class OrderPlacingStrategyInfo : ScriptInfo
{
    public OrderPlacingStrategyInfo(Type type, string name)
        : base(type, name)
    { }
}
