namespace TradingPlatform.BusinessLayer;

public sealed partial class Core
{
    /// <summary>The futures of a root or underlier from the connection asked (every connected one where none is named).</summary>
    public IList<Symbol> GetFutureContracts(GetFutureContractsRequestParameters parameters)
        => this.Connections.Connected
            .Where(c => parameters.ConnectionId == null || c.Id == parameters.ConnectionId)
            .SelectMany(c => c.GetFutureContracts(parameters))
            .ToList();
}
