using TradingPlatform.BusinessLayer;

namespace PrinoZo;

/// <summary>The symbols the terminal subscribed, per kind of quote.</summary>
internal sealed class SubscriptionsCache
{
    private readonly object locker = new();
    private readonly Dictionary<SubscribeQuoteType, HashSet<string>> symbols = new();

    public void AddSubscription(SubscribeQuoteType type, string symbolId)
    {
        lock (locker)
        {
            if (!symbols.TryGetValue(type, out var set))
                symbols[type] = set = new HashSet<string>();
            set.Add(symbolId);
        }
    }

    public void RemoveSubscription(SubscribeQuoteType type, string symbolId)
    {
        lock (locker)
        {
            if (symbols.TryGetValue(type, out var set))
                set.Remove(symbolId);
        }
    }

    public bool IsSubscribed(SubscribeQuoteType type, string symbolId)
    {
        lock (locker)
            return symbols.TryGetValue(type, out var set) && set.Contains(symbolId);
    }

    public bool HasAnySubscription(string symbolId)
    {
        lock (locker)
            return symbols.Values.Any(set => set.Contains(symbolId));
    }

    public string[] FindSubscribedSymbols(SubscribeQuoteType type)
    {
        lock (locker)
            return symbols.TryGetValue(type, out var set) ? set.ToArray() : Array.Empty<string>();
    }

    public string[] FindAllSubscribedSymbols()
    {
        lock (locker)
            return symbols.Values.SelectMany(set => set).Distinct().ToArray();
    }
}
