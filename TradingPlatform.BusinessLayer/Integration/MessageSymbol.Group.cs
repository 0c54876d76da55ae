namespace TradingPlatform.BusinessLayer.Integration;

public partial class MessageSymbol
{
    /// <summary>The id of the vendor's symbol group (a MessageSymbolGroup) the symbol belongs to.</summary>
    public string GroupId { get; set; }
}
