using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Serialization;

namespace TradingPlatform.BusinessLayer;

/// <summary>The option series a symbol belongs to (its vendor names it by id); it shows as its id and gives its vendor
/// message for a replay's snapshot.</summary>
public partial class OptionSerie : IMessageBuilder<MessageOptionSerie>
{
    public string Id { get; }

    public OptionSerie(string id) => this.Id = id;

    public static implicit operator OptionSerie(string id) => id == null ? null : new OptionSerie(id);

    public MessageOptionSerie BuildMessage() => new() { Id = this.Id, Name = this.Id };

    public override string ToString() => this.Id;
}
