namespace TradingPlatform.BusinessLayer.Integration;

public partial class MessageTrade
{
    public MessageTrade()
    { }

    /// <summary>A fill of the given symbol.</summary>
    public MessageTrade(string symbolId)
    {
        this.SymbolId = symbolId;
    }

    /// <summary>The fill price (the same as Price).</summary>
    public double TradePrice
    {
        get => this.Price;
        set => this.Price = value;
    }

    /// <summary>The fill time (the same as DateTime).</summary>
    public DateTime Time
    {
        get => this.DateTime;
        set => this.DateTime = value;
    }
}
