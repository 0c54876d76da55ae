namespace 낙;

/// <summary>The endpoints, keys and kind of one connection, as the connection builders fill them in.</summary>
internal class BinanceConnectionInfo
{
    public string ApiKey { get; set; }

    public string SecretKey { get; set; }

    public string ConnectionType { get; set; }

    public string PingEndpoint { get; set; }

    public bool IsTestnet { get; set; }

    public bool IsPortfolioMargin { get; set; }

    public string BaseMarketDataRestEndpoint { get; set; }

    public string BaseTradingRestEndpoint { get; set; }

    public string BaseMarketDataWssEndpoint { get; set; }

    public string BaseTradingWssEndpoint { get; set; }
}
