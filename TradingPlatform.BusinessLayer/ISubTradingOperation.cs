namespace TradingPlatform.BusinessLayer;

/// <summary>A request sent as part of a group trading operation.</summary>
public interface ISubTradingOperation
{
    GroupTradingOperation ParentOperation { get; }
}
