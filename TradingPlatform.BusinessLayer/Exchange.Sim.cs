using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Serialization;

namespace TradingPlatform.BusinessLayer;

public partial class Exchange : IMessageBuilder<MessageExchange>
{
    MessageExchange IMessageBuilder<MessageExchange>.BuildMessage() => new() { Id = this.Id, ExchangeName = this.ExchangeName };
}
