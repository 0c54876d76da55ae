using TradingPlatform.BusinessLayer;

namespace CancelAllOpenOrdersRequests;

/// <summary>A custom request to cancel working orders of one symbol (the listed ones, or all where none is listed).</summary>
public class CancelAllOpenOrdersOnSymbolRequest : RequestParameters
{
    public override RequestType Type => RequestType.ExecuteCustom;
    public SymbolComplexIdentifier SymbolComplexIdentifier { get; set; }
    public string[] OrderIdArray { get; set; }
}
