namespace TradingPlatform.BusinessLayer;

public partial class Core
{
    /// <summary>
    /// The trades history of the connected connections (one, where an id is given), each connection's trades handed to
    /// the callback as they are loaded (Connection.GetTradesHistory: cached where the vendor allows it); the second
    /// argument is true with the last connection's trades.
    /// </summary>
    public void GetTrades(TradesHistoryRequestParameters parameters, Action<IList<Trade>, bool> callback, string connectionId = null)
    {
        var connections = this.Connections.Connected.Where(c => connectionId == null || c.Id == connectionId).ToArray();
        if (connections.Length == 0)
        {
            callback?.Invoke(new List<Trade>(), true);
            return;
        }
        for (int i = 0; i < connections.Length; i++)
        {
            parameters.CancellationToken.ThrowIfCancellationRequested();
            var trades = connections[i].GetTradesHistory(parameters);
            callback?.Invoke(trades, i == connections.Length - 1);
        }
    }
}
