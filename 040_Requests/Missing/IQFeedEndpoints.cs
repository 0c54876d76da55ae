namespace IQFeedClient
{
    /// <summary>
    /// Where IQFeedSocket connects: the host (hidden in the string table) and the port per channel. Left null they keep
    /// the code's own values; a setting or test sets them to point the client at a local stand-in.
    /// </summary>
    internal static class IQFeedEndpoints
    {
        public static string Host { get; set; }

        public static System.Collections.Concurrent.ConcurrentDictionary<int, int> PortOverrides { get; } = new();

        public static int Resolve(int port) => PortOverrides.TryGetValue(port, out var p) ? p : port;
    }
}
