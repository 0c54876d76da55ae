using System.Collections.Concurrent;
using TradingPlatform.BusinessLayer.Integration;

namespace TradingPlatform.BusinessLayer;

public partial class Connection
{
    private readonly ConcurrentDictionary<(string name, string accountId), object> rules = new();

    /// <summary>A trading request is about to go to the vendor.</summary>
    public event EventHandler<RequestEventArgs> NewRequest;

    /// <summary>The vendor answered a trading request.</summary>
    public event EventHandler<PerformedRequestEventArgs> NewPerformedRequest;

    internal bool TryGetRule(string name, string accountId, out object value)
        => this.rules.TryGetValue((name, accountId), out value) || this.rules.TryGetValue((name, null), out value);

    private void OnMessageRule(MessageRule rule)
        => this.rules[(rule.Name, rule.AccountId)] = rule.Value;

    private void OnRequest(RequestParameters parameters)
    {
        if (parameters is TradingRequestParameters { ConnectionId: null } tradingRequest)
            tradingRequest.ConnectionId = this.Id;
        this.NewRequest?.Invoke(this, new RequestEventArgs(parameters));
        Core.Instance.OnNewRequest(this, parameters);
    }

    private void OnPerformedRequest(RequestParameters parameters, object result)
    {
        this.NewPerformedRequest?.Invoke(this, new PerformedRequestEventArgs(parameters, result));
        Core.Instance.OnNewPerformedRequest(this, parameters, result);
    }
}
