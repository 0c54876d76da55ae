using TradingPlatform.BusinessLayer;

namespace CancelAllOpenOrdersRequests;

/// <summary>A custom request to cancel every working order of one symbol on an account.</summary>
public class CancelAllOpenOrdersOnSymbolAndAccountRequest : CancelAllOpenOrdersOnAccountRequest
{
    public SymbolComplexIdentifier SymbolComplexIdentifier { get; set; }
}
