namespace TradingPlatform.BusinessLayer.Integration;

/// <summary>An exchange message made from its id alone (056): the id is also its name.</summary>
public partial class MessageExchange
{
    public MessageExchange()
    {
    }

    public MessageExchange(string id)
    {
        this.Id = id;
        this.ExchangeName = id;
    }
}
