namespace KuCoinVendor
{
    /// <summary>
    /// Where a client sends its requests: the REST base address (scheme and host, optionally a port). The
    /// WebSocket address comes from the bullet token handshake made on this base.
    /// </summary>
    internal class KuCoinEnvironment
    {
        public KuCoinEnvironment(string restUrl) => this.RestUrl = restUrl;

        public string RestUrl { get; }
    }

    /// <summary>The production environments Connect uses (hidden addresses: markers).</summary>
    internal static class Settings
    {
        public static KuCoinEnvironment ProductionSpotClientSettings { get; } = new(Strings.ProductionSpotRestUrl);
        public static KuCoinEnvironment ProductionDerivativeClientSettings { get; } = new(Strings.ProductionDerivativeRestUrl);
    }
}
