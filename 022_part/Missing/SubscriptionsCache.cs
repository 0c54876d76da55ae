namespace 낙;

using TradingPlatform.BusinessLayer;

/// <summary>The symbols subscribed, per kind of quote.</summary>
internal sealed class SubscriptionsCache : IDisposable
{
    private readonly object locker = new();
    private readonly Dictionary<SubscribeQuoteType, HashSet<string>> symbols = new();

    /// <summary>Adds a subscription; true when it was not there yet.</summary>
    public bool AddSubscription(SubscribeQuoteType type, string symbolId)
    {
        lock (this.locker)
        {
            if (!this.symbols.TryGetValue(type, out var set))
                this.symbols[type] = set = new HashSet<string>();
            return set.Add(symbolId);
        }
    }

    /// <summary>Removes a subscription; true when it was there.</summary>
    public bool RemoveSubscription(SubscribeQuoteType type, string symbolId)
    {
        lock (this.locker)
            return this.symbols.TryGetValue(type, out var set) && set.Remove(symbolId);
    }

    public bool HasAnySubscription(string symbolId)
    {
        lock (this.locker)
            return this.symbols.Values.Any(set => set.Contains(symbolId));
    }

    public string[] FindSubscribedSymbols(SubscribeQuoteType type)
    {
        lock (this.locker)
            return this.symbols.TryGetValue(type, out var set) ? set.ToArray() : Array.Empty<string>();
    }

    public void Dispose()
    {
        lock (this.locker)
            this.symbols.Clear();
    }
}
