using System.Collections;

namespace TradingPlatform.BusinessLayer.Utils;

/// <summary>A one-to-one map that is looked up both ways (direct: T1 to T2, reverse: T2 to T1).</summary>
public partial class Map<T1, T2> : IEnumerable<KeyValuePair<T1, T2>>
{
    private readonly Dictionary<T1, T2> direct = new();
    private readonly Dictionary<T2, T1> reverse = new();

    public int Count => this.direct.Count;

    public void Add(T1 first, T2 second)
    {
        this.direct.Add(first, second);
        this.reverse[second] = first;
    }

    public bool TryGetDirect(T1 first, out T2 second) => this.direct.TryGetValue(first, out second);
    public bool TryGetReverse(T2 second, out T1 first) => this.reverse.TryGetValue(second, out first);
    public bool ContainsDirect(T1 first) => this.direct.ContainsKey(first);
    public bool ContainsReverse(T2 second) => this.reverse.ContainsKey(second);

    public IEnumerator<KeyValuePair<T1, T2>> GetEnumerator() => this.direct.GetEnumerator();
    IEnumerator IEnumerable.GetEnumerator() => this.GetEnumerator();
}
