namespace a;

/// <summary>
/// The part's hidden-string accessor (absent; called by the MarketHighLow and MarketPriceLimits messages for their
/// default market id). Its table is not in the repository: the accessor returns a marker made from its own name.
/// </summary>
internal static class ba
{
    internal static string 넌냻() => "{넌냻}";
    // The client socket's (src/LorneRixClient/T4WebsocketClient.cs) error and log texts.
    internal static string 냂냂() => "{냂냂}";
    internal static string 냂낤() => "{냂낤}";
    internal static string 냂냭() => "{냂냭}";
    internal static string 냂너() => "{냂너}";
    internal static string 냂난() => "{냂난}";
    internal static string 냂냣() => "{냂냣}";
    // OrderStorage's (src/LorneRixClient/OrderStorage.cs) order types of a group's take-profit and stop-loss legs, and the separator
    // of its group id.
    internal static string 납냦() => "{납냦}";
    internal static string 납냳() => "{납냳}";
    internal static string 냂낷() => "{냂낷}";
}
