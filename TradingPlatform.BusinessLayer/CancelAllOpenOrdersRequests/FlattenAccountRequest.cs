using TradingPlatform.BusinessLayer;

namespace CancelAllOpenOrdersRequests;

/// <summary>A custom request to close every position and cancel every working order of an account.</summary>
public class FlattenAccountRequest : RequestParameters
{
    public override RequestType Type => RequestType.ExecuteCustom;
    public string AccountId { get; set; }
    public AccountComplexIdentifier AccountComplexIdentifier { get; set; }
}
