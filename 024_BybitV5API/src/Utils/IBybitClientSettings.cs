namespace BybitV5API.Utils
{
    /// <summary>
    /// Connection settings, which are required by websocket client
    /// </summary>
    public interface IBybitClientSettings
    {
        /// <summary>
        /// Rest endpoint address
        /// </summary>
        public string Rest { get; }

        /// <summary>
        /// Server time
        /// </summary>
        public string ServerTimeRest { get; }

        /// <summary>
        /// Spot websocket endpoint address
        /// </summary>
        public string SpotWss { get; }

        /// <summary>
        /// Linear perpetual websocket endpoint address
        /// </summary>
        public string PerpetualWss { get; }

        /// <summary>
        /// Inverse websocket endpoint address
        /// </summary>
        public string InverseWss { get; }

        /// <summary>
        /// Options websocket endpoint address
        /// </summary>
        public string OptionsWss { get; }

        /// <summary>
        /// Private websocket endpoint address
        /// </summary>
        public string PrivateWss { get; }

        /// <summary>
        /// Trading websocket endpoint address
        /// </summary>
        public string TradingWss { get; }

        /// <summary>
        /// Manager should establish spot web socket connection (wss)
        /// </summary>
        public bool UseSpot { get; }

        /// <summary>
        /// Manager should establish inverse web socket connection (wss)
        /// </summary>
        public bool UseInverse { get; }

        /// <summary>
        /// Manager should establish linear web socket connection (wss)
        /// </summary>
        public bool UseLinear { get; }

        /// <summary>
        /// Manager should establish options web socket connection (wss)
        /// </summary>
        public bool UseOptions { get; }

        /// <summary>
        /// Manager should establish open interest connection (rest)
        /// </summary>
        public bool LoadOpenInterest { get; }

        /// <summary>
        /// Testnet
        /// </summary>
        public bool IsTestnet { get; }

        /// <summary>
        /// Demo mode
        /// </summary>
        public bool IsDemo { get; }

        /// <summary>
        /// Your API Key
        /// </summary>
        public string? ApiKey { get; }

        /// <summary>
        /// Your Secret Key
        /// </summary>
        public string? SecretKey { get; }

        /// <summary>
        /// Platform id
        /// </summary>
        public string? SiteId { get; }
    }
}
