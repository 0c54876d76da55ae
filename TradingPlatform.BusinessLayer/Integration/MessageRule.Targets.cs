namespace TradingPlatform.BusinessLayer.Integration;

public partial class MessageRule
{
    /// <summary>The symbol the rule is set for (null: every symbol of the connection).</summary>
    public string SymbolId { get; set; }

    /// <summary>The order type the rule is set for (null: every order type).</summary>
    public string OrderTypeId { get; set; }
}
