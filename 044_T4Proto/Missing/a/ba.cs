namespace a;

/// <summary>
/// The part's hidden-string accessor (absent; called by the MarketHighLow and MarketPriceLimits messages for their
/// default market id). Its table is not in the repository: the accessor returns a marker made from its own name.
/// </summary>
internal static class ba
{
    internal static string 넌냻() => "{넌냻}";
    // The client socket's (src/_/T4WebsocketClient.cs) error and log texts.
    internal static string 냂냂() => "{냂냂}";
    internal static string 냂낤() => "{냂낤}";
    internal static string 냂냭() => "{냂냭}";
    internal static string 냂너() => "{냂너}";
    internal static string 냂난() => "{냂난}";
    internal static string 냂냣() => "{냂냣}";
}
