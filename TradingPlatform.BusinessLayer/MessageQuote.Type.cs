namespace TradingPlatform.BusinessLayer;

public abstract partial class MessageQuote
{
    /// <summary>The message's kind, from its class.</summary>
    public MessageType Type => this switch
    {
        Quote => MessageType.Quote,
        Last => MessageType.Last,
        Mark => MessageType.Mark,
        DOMQuote => MessageType.DOMQuote,
        Level2Quote => MessageType.Level2,
        DayBar => MessageType.DayBar,
        _ => MessageType.Unknown,
    };
}
