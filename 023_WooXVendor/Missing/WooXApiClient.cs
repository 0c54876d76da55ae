
namespace WooXVendor
{
    /// <summary>
    /// The exchange access the inner vendor is built on (WooXVendor.Connect creates it from the connection's
    /// configuration; WooXMarketDataVendor and the trading vendor take it). Here it holds the public market connector.
    /// </summary>
    internal partial class WooXApiClient
    {
        public WooXApiClient(Core.WooXConnectionSettings configuration)
        {
            this.Configuration = configuration;
            this.Connector = new Connection.WooXConnector(configuration);
        }

        internal Core.WooXConnectionSettings Configuration { get; }

        internal Connection.WooXConnector Connector { get; }
    }
}
