// The base of the Server generation's symbol topics (absent), written from its callers (SymbolDataTopic<T>).
using TradingPlatform.BusinessLayer;
using TradingPlatform.RTD.Protocol;

namespace TradingPlatform.RTD.Server;

/// <summary>A topic that sends its values through messageSender; its background work ends on Dispose.</summary>
internal abstract class DataTopic : RtdTopic
{
    protected readonly int topicId;

    protected Action<RtdMessageDataBase> messageSender;

    private readonly CancellationTokenSource cancellationTokenSource = new CancellationTokenSource();

    protected CancellationToken cancellationToken => this.cancellationTokenSource.Token;

    protected DataTopic(int topicId, Action<RtdMessageDataBase> messageSender)
    {
        this.topicId = topicId;
        this.messageSender = messageSender;
    }

    public override void Dispose()
    {
        this.cancellationTokenSource.Cancel();
        this.messageSender = null;
    }

    /// <summary>
    /// The symbol of that id on the named connection; without a name every connection is searched and the symbol must
    /// be found in at most one. Null where no connection has it.
    /// </summary>
    protected static Symbol FindSymbol(string symbolName, string connectionName)
    {
        var request = new GetSymbolRequestParameters { SymbolId = symbolName };
        if (string.IsNullOrEmpty(connectionName))
        {
            var symbols = Core.Instance.Connections.All
                .Select(c => Core.Instance.GetSymbol(request, c.Id))
                .Where(s => s != null)
                .ToList();
            if (symbols.Count > 1)
                throw new ArgumentException("Symbol requested in several connections, specify service name");
            return symbols.FirstOrDefault();
        }

        var connection = Core.Instance.Connections.All.FirstOrDefault(c => c.Name == connectionName);
        if (connection == null)
            throw new ArgumentException($"Connection '{connectionName}' not found");
        return Core.Instance.GetSymbol(request, connection.Id);
    }
}
