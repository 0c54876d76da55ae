namespace TradingPlatform.BusinessLayer.Utils;

/// <summary>The news feeds of an RSS setting (kind RSS): an editable list of named addresses.</summary>
public class Rss : List<RssItem>
{
    public Rss()
    { }

    public Rss(IEnumerable<RssItem> items)
        : base(items)
    { }
}

/// <summary>One feed: its name, its address and whether it is read.</summary>
public class RssItem
{
    public bool Active { get; set; }
    public string Name { get; set; }
    public string Url { get; set; }

    public override string ToString() => $"{this.Name} ({this.Url})";
}
