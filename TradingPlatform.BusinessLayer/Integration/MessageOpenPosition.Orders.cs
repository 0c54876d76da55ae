namespace TradingPlatform.BusinessLayer.Integration;

public partial class MessageOpenPosition
{
    /// <summary>Extra facts of the position (its product code, the codes it can be converted to…), as the vendor names them.</summary>
    public List<AdditionalInfoItem> AdditionalInfoItems { get; set; } = new();
}
