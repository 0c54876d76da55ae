using TradingPlatform.BusinessLayer.Integration;

namespace TradingPlatform.BusinessLayer.Serialization;

public partial class SnapshotData
{
    /// <summary>The open orders of the snapshot (the same list as <see cref="OrderMessages"/>).</summary>
    public List<MessageOpenOrder> OpenOrdersMessages
    {
        get => this.OrderMessages;
        set => this.OrderMessages = value;
    }

    public List<MessageOpenDeliveredAsset> OpenDeliveredAssetMessages { get; set; } = new();
}
