using TradingPlatform.BusinessLayer;

namespace CancelAllOpenOrdersRequests;

/// <summary>A custom request to cancel every working order of one symbol on an account.</summary>
public class CancelAllOpenOrdersOnSymbolAndAccountRequest : RequestParameters
{
    public override RequestType Type => RequestType.ExecuteCustom;
    public string AccountId { get; set; }
    public AccountComplexIdentifier AccountComplexIdentifier { get; set; }
    public SymbolComplexIdentifier SymbolComplexIdentifier { get; set; }
}
