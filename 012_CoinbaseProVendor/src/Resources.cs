namespace CoinbaseProVendor
{
    /// <summary>
    /// The vendor's texts (its resource file is not in the repository: each returns a marker made from its own name).
    /// </summary>
    internal static class Resources
    {
        public static string msg_connectionCancelled => "{msg_connectionCancelled}";
        public static string msg_connectionFailed => "{msg_connectionFailed}";
        public static string msg_withoutTicks => "{msg_withoutTicks}";
        public static string msg_description_divider => "{msg_description_divider}";
    }
}
