namespace TradingPlatform.BusinessLayer;

/// <summary>A vendor request to join orders into one OCO group (one filled or cancelled cancels the others).</summary>
public class LinkOCORequestParameters : RequestParameters
{
    public override RequestType Type => RequestType.ExecuteCustom;

    public IList<IOrder> OrdersToLink { get; set; } = new List<IOrder>();
}
