namespace TradingPlatform.BusinessLayer.Integration;

public partial class MessageSymbol
{
    /// <summary>Id of the sessions container (a MessageSessionsContainer of the connection) the symbol trades in.</summary>
    public string SessionsContainerId { get; set; }
}
