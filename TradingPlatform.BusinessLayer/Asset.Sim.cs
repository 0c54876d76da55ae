using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Serialization;

namespace TradingPlatform.BusinessLayer;

public partial class Asset : IMessageBuilder<MessageAsset>
{
    /// <summary>The smallest change of an amount of the asset (one unit of its last decimal).</summary>
    public double MinimumChange => Math.Pow(10, -this.Precision);

    MessageAsset IMessageBuilder<MessageAsset>.BuildMessage() => new() { Id = this.Id, Name = this.Name, MinimumChange = this.MinimumChange };
}
