namespace TradingPlatform.BusinessLayer.Integration;

public partial class MessageOpenOrder
{
    /// <summary>The order's attached stop loss and take profit.</summary>
    public SlTpHolder StopLoss { get; set; }
    public SlTpHolder TakeProfit { get; set; }

    /// <summary>Extra facts of the order (its flags, as the vendor names them).</summary>
    public List<AdditionalInfoItem> AdditionalInfoItems { get; set; } = new();
}
