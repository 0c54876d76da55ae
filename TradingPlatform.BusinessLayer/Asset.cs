namespace TradingPlatform.BusinessLayer;

/// <summary>A currency or coin a connection knows.</summary>
public partial class Asset
{
    public string Id { get; internal set; }
    public string Name { get; internal set; }
    public string ConnectionId { get; internal set; }

    public Asset(string id, string name = null, string connectionId = null)
    {
        this.Id = id;
        this.Name = name ?? id;
        this.ConnectionId = connectionId;
    }

    public override string ToString() => this.Name;
}
