/// <summary>
/// The order settings pick a list item by comparing its value (an object: a number or a text) with the wanted
/// one; compared as the values themselves compare (equal values give 0).
/// </summary>
internal static class SelectItemValueComparison
{
    public static int CompareTo(this object value, object other)
        => System.Collections.Comparer.Default.Compare(value, other);
}
