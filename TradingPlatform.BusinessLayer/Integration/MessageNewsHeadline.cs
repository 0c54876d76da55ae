namespace TradingPlatform.BusinessLayer.Integration;

/// <summary>A news headline of a vendor's feed; its text is asked for separately (Vendor.GetNewsArticleContent).</summary>
public class MessageNewsHeadline : Message
{
    public string Id { get; set; }
    /// <summary>The news subscription the headline is pushed for (empty for a requested list).</summary>
    public string SubscribeId { get; set; }
    public string Title { get; set; }
    public string Category { get; set; }
    public DateTime CreationDate { get; set; }
    public string SourceLink { get; set; }
    public string[] SymbolsIds { get; set; }
}
