namespace NativeClient
{
    /// <summary>
    /// The settings the public vendor builds (absent under this name): the part's ConnectionSettings. This build's
    /// reading of the arguments: the access key and password are the user's login, the static address is the host,
    /// the demo/real account name is the operator id and the static endpoint its operator password.
    /// </summary>
    internal class ClientSettings : BellaVio.Internal.ConnectionSettings
    {
        public ClientSettings(string login, string password, string staticIp, string staticEndpoint, string username, int accountPort, bool securedConnection)
            : base(login, password, username, staticEndpoint, staticIp, accountPort, securedConnection)
        {
        }
    }

    /// <summary>
    /// The client the public vendor builds (absent under this name): the part's order-service client ValratecOrderServiceClient (the MQTT
    /// client ValratecMqttClient with the account's balance, fill, position and strategy streams and the order requests).
    /// </summary>
    internal class Client : 낭.ValratecOrderServiceClient
    {
        public Client(ClientSettings settings) : base(settings)
        {
        }
    }

    /// <summary>
    /// The vendor the public vendor forwards to (absent under this name): the part's trading vendor 낭.BellaVioTradingVendor (accounts,
    /// orders, positions and trades over the market-data vendor 낭.BellaVioMarketDataVendor).
    /// </summary>
    internal class TraderVendor : 낭.BellaVioTradingVendor
    {
        public TraderVendor(Client client) : base(client)
        {
        }
    }
}
