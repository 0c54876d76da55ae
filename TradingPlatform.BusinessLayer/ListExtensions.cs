namespace TradingPlatform.BusinessLayer;

public static class ListExtensions
{
    /// <summary>Adds the items at the end of the list (a List's own AddRange where it is one).</summary>
    public static void AddRange<T>(this IList<T> list, IEnumerable<T> items)
    {
        if (list is List<T> concrete)
        {
            concrete.AddRange(items);
            return;
        }
        foreach (var item in items)
            list.Add(item);
    }
}
