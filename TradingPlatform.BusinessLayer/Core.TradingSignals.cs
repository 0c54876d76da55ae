using TradingPlatform.BusinessLayer.Integration;

namespace TradingPlatform.BusinessLayer;

/// <summary>
/// The trading signals the connections' vendors publish (046's signals panel, notification center and order entry):
/// each kept under its connection and id; a connection's signals go when it disconnects.
/// </summary>
public sealed partial class Core
{
    private readonly Dictionary<string, TradingSignal> tradingSignals = new();
    private bool tradingSignalsFollowConnections;

    /// <summary>A signal was published (Created), published again (Updated) or removed (Removed).</summary>
    public event EventHandler<TradingSignalEventArgs> TradingSignalUpdate;

    /// <summary>The signals of the connections, oldest first.</summary>
    public TradingSignal[] TradingSignals
    {
        get
        {
            lock (this.tradingSignals)
                return this.tradingSignals.Values.OrderBy(s => s.Published).ToArray();
        }
    }

    internal void OnMessageTradingSignal(Connection connection, MessageTradingSignal message)
    {
        TradingSignal signal;
        EntityLifecycle lifecycle = EntityLifecycle.Updated;
        lock (this.tradingSignals)
        {
            if (!this.tradingSignalsFollowConnections)
            {
                this.Connections.ConnectionStateChanged += this.RemoveTradingSignalsOfDisconnected;
                this.tradingSignalsFollowConnections = true;
            }

            string key = connection.Id + "|" + message.SignalId;
            if (!this.tradingSignals.TryGetValue(key, out signal))
            {
                this.tradingSignals[key] = signal = new TradingSignal { Connection = connection, Id = message.SignalId };
                lifecycle = EntityLifecycle.Created;
            }
            signal.Update(message);
        }
        this.TradingSignalUpdate?.Invoke(connection, new TradingSignalEventArgs(signal, lifecycle));
    }

    private void RemoveTradingSignalsOfDisconnected(object sender, ConnectionStateChangedEventArgs e)
    {
        if (e.NewState != ConnectionState.Disconnected)
            return;
        List<TradingSignal> removed;
        lock (this.tradingSignals)
        {
            removed = this.tradingSignals.Where(p => p.Value.Connection == e.Connection).Select(p => p.Value).ToList();
            foreach (var signal in removed)
                this.tradingSignals.Remove(e.Connection.Id + "|" + signal.Id);
        }
        foreach (var signal in removed)
            this.TradingSignalUpdate?.Invoke(e.Connection, new TradingSignalEventArgs(signal, EntityLifecycle.Removed));
    }
}
