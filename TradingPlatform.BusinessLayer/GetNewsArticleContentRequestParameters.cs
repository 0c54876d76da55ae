namespace TradingPlatform.BusinessLayer;

/// <summary>The text of one article, by the id of its headline.</summary>
public class GetNewsArticleContentRequestParameters : RequestParameters
{
    public override RequestType Type => RequestType.GetNewsArticleContent;

    public string ArticleId { get; set; }
}
