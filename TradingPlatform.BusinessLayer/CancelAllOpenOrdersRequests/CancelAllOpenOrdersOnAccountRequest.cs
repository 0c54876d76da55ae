using TradingPlatform.BusinessLayer;

namespace CancelAllOpenOrdersRequests;

/// <summary>A custom request to cancel every working order of an account.</summary>
public class CancelAllOpenOrdersOnAccountRequest : RequestParameters
{
    public override RequestType Type => RequestType.ExecuteCustom;
    public string AccountId { get; set; }
    public AccountComplexIdentifier AccountComplexIdentifier { get; set; }
}
