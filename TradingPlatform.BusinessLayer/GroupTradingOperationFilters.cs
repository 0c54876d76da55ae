namespace TradingPlatform.BusinessLayer;

/// <summary>Which repeaters of a group trading operation it is meant for (none: it is repeated nowhere).</summary>
[Flags]
public enum GroupTradingOperationFilters
{
    None = 0,
    SkipAll = 1,
    SkipByClient = 2,
    SkipExternalRequests = 4,
    SkipByCopyTrading = 8,
}
