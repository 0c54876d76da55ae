namespace TradingPlatform.BusinessLayer.Utils;

public static class ListSplitExtensions
{
    /// <summary>The list in consecutive chunks of at most size items.</summary>
    public static IEnumerable<List<T>> SplitList<T>(this List<T> list, int size)
    {
        for (var i = 0; i < list.Count; i += size)
            yield return list.GetRange(i, Math.Min(size, list.Count - i));
    }
}
