namespace a
{
    /// <summary>Hidden string accessors of the part (their table is not in the repository): each returns a marker of its own name.</summary>
    internal static class ab
    {
        internal static string 낒냃() => "{낒냃}";
    }
}
