using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Serialization;

namespace TradingPlatform.BusinessLayer;

/// <summary>One expiration of an underlier's options on a connection, as the vendor lists it; a symbol's series (its
/// vendor names it by id) gives its vendor message for a replay's snapshot.</summary>
public partial class OptionSerie : IMessageBuilder<MessageOptionSerie>
{
    public string Id { get; }
    public string Name { get; }
    public string ConnectionId { get; }
    public string UnderlierId { get; }
    public Symbol Underlier { get; }
    public string ExchangeId { get; }
    public Exchange Exchange { get; }
    public DateTime ExpirationDate { get; }

    /// <summary>The name shown: the vendor's name, else the expiration date.</summary>
    public string VisualName => string.IsNullOrEmpty(this.Name) ? this.ExpirationDate.ToString("dd MMM yyyy") : this.Name;

    internal OptionSerie(MessageOptionSerie message, Symbol underlier, Connection connection)
    {
        this.Id = message.Id;
        this.Name = message.Name;
        this.ConnectionId = connection?.Id;
        this.UnderlierId = message.UnderlierId ?? underlier?.Id;
        this.Underlier = underlier;
        this.ExchangeId = message.ExchangeId ?? underlier?.ExchangeId;
        this.Exchange = connection?.BusinessObjects.Exchanges.FirstOrDefault(e => e.Id == this.ExchangeId) ?? underlier?.Exchange;
        this.ExpirationDate = message.ExpirationDate;
        this.SerieType = message.SerieType;
    }

    /// <summary>A series known by its id only (a symbol's).</summary>
    public OptionSerie(string id) => this.Id = this.Name = id;

    public static implicit operator OptionSerie(string id) => id == null ? null : new OptionSerie(id);

    public MessageOptionSerie BuildMessage() => new() { Id = this.Id, Name = this.Name, UnderlierId = this.UnderlierId, ExchangeId = this.ExchangeId, ExpirationDate = this.ExpirationDate };

    public override string ToString() => this.VisualName;
}
