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

    /// <summary>
    /// A snapshot read from the wire (the backtest console's result) carries only its protobuf members: the lists it
    /// does not carry are empty, not missing, as its readers enumerate each of them.
    /// </summary>
    [ProtoBuf.ProtoAfterDeserialization]
    private void OnDeserialized()
    {
        this.CryptoAccounts ??= new();
        this.AssetBalances ??= new();
    }
}
