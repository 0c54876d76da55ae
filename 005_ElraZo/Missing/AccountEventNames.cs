// The account stream's event names, which nothing in the repository defines.
namespace ElraZo.WebSocketApi.Account
{
    /// <summary>The account stream's event names (the "event" values the converter tells apart).</summary>
    internal static class AccountEventNames
    {
        public const string Order = "order";
        public const string Heartbeat = "heartbeat";
    }
}
