namespace TradingPlatform.BusinessLayer;

/// <summary>The headlines published between From and To.</summary>
public class GetNewsRequestParameters : NewsRequestParametersBase
{
    public override RequestType Type => RequestType.GetNews;

    public DateTime From { get; set; }
    public DateTime To { get; set; }
}
