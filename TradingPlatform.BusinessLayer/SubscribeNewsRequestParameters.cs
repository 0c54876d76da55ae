namespace TradingPlatform.BusinessLayer;

/// <summary>A subscription to new headlines, known by its SubscribeId.</summary>
public class SubscribeNewsRequestParameters : NewsRequestParametersBase
{
    public override RequestType Type => RequestType.SubscribeNews;

    public string SubscribeId { get; set; }
}
