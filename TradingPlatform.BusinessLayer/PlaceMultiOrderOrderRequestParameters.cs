namespace TradingPlatform.BusinessLayer;

/// <summary>Several orders placed in one request (e.g. the legs of a group); each leg is a full order request.</summary>
public partial class PlaceMultiOrderOrderRequestParameters : RequestParameters
{
    public override RequestType Type => RequestType.PlaceMultiOrder;

    public PlaceOrderRequestParameters[] OrderParameters { get; set; } = Array.Empty<PlaceOrderRequestParameters>();
}
