namespace TradingPlatform.BusinessLayer.Integration;

public partial class MessageDealTicket
{
    /// <summary>A notice that a request was refused, with the reason.</summary>
    public static MessageDealTicket CreateRefuseDealTicket(string text, string symbolId = null, string accountId = null)
        => Create(DealTicketType.Refuse, text, symbolId, accountId);

    /// <summary>A notice for the user's information.</summary>
    public static MessageDealTicket CreateInfoDealTicket(string text, string symbolId = null, string accountId = null)
        => Create(DealTicketType.Info, text, symbolId, accountId);

    /// <summary>Kind of the notice.</summary>
    public DealTicketType DealTicketType { get; set; }

    private static MessageDealTicket Create(DealTicketType type, string text, string symbolId, string accountId) => new()
    {
        DealTicketType = type,
        Header = type.ToString(),
        Text = text,
        Time = DateTime.UtcNow,
        SymbolId = symbolId,
        AccountId = accountId
    };
}
