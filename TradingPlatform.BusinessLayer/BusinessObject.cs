namespace TradingPlatform.BusinessLayer;

/// <summary>An object of a connection (a symbol, an account): the id of the connection it came from.</summary>
public abstract partial class BusinessObject
{
    public string ConnectionId => this.GetConnectionId();

    protected abstract string GetConnectionId();
}
