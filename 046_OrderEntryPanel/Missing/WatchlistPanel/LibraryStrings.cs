namespace WatchlistPanel
{
    /// <summary>Stand-in for the string holder LibraryStrings the watchlist's indicator settings read (its texts are
    /// absent): each member is a marker made from its name.</summary>
    internal static class LibraryStrings
    {
        public const string General = "{LibraryStrings.General}";
    }
}
