using TradingPlatform.BusinessLayer.Integration;

namespace TradingPlatform.BusinessLayer;

/// <summary>A news headline of a connection's feed; its symbols are resolved on demand (LoadSymbols), its text is asked
/// for through the connection (GetNewsArticleContent).</summary>
public class NewsArticle
{
    private readonly string[] symbolsIds;

    public NewsArticle(MessageNewsHeadline message, Connection connection)
    {
        this.Id = message.Id;
        this.Title = message.Title;
        this.Category = message.Category;
        this.CreationDate = message.CreationDate;
        this.SourceLink = message.SourceLink;
        this.Connection = connection;
        this.symbolsIds = message.SymbolsIds ?? Array.Empty<string>();
    }

    public string Id { get; }
    public string Title { get; }
    public string Category { get; }
    public DateTime CreationDate { get; }
    public string SourceLink { get; }
    public Connection Connection { get; }
    public string ConnectionId => this.Connection?.Id;

    /// <summary>The symbols the headline names, once loaded.</summary>
    public Symbol[] Symbols { get; private set; } = Array.Empty<Symbol>();

    /// <summary>True while the headline names symbols not loaded yet.</summary>
    public bool NeedToLoadSymbols => this.symbolsIds.Length > 0 && this.Symbols.Length == 0;

    /// <summary>Resolves the named symbols through the core (the ones the connection can't find are left out).</summary>
    public void LoadSymbols()
    {
        this.Symbols = this.symbolsIds
            .Select(id => Core.Instance.GetSymbol(new BusinessObjectInfo { ConnectionId = this.ConnectionId, Id = id }))
            .Where(s => s != null)
            .ToArray();
    }
}
