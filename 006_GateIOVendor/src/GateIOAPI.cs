/*
 * Holds the Gate.io connection settings: the REST endpoint, public and private websocket endpoints
 * per market, a demo flag, and which product kinds to use.
 */
namespace GateIOVendor
{
    using global::GateIOVendor.API;

    // Important links (English):
    // Websockets: https://www.gate.io/docs/developers/apiv4/ws/en/
    // API: https://www.gate.io/docs/developers/apiv4/en/

    internal class GateIOAPI
    {
        public string RestEndpoint { get; set; }
        public bool IsDemo { get; set; }
        public string PublicSpotWebsoketEndpoint { get; set; }
        public string PublicFuturesUSDTWebsoketEndpoint { get; set; }
        public string PublicFuturesBTCWebsoketEndpoint { get; set; }
        public string PrivateSpotWebsoketEndpoint { get; set; }
        public string PrivateFuturesWebsoketEndpoint { get; set; }
        public string TestNetFuturesWebsoketEndpoint { get; set; }

        public readonly GateIOProductType InstrumentsAvailable;

        /// <summary>
        /// Sets only the REST endpoint and the three public websocket endpoints. The private and
        /// test-net endpoints and IsDemo keep their defaults (null and false) until assigned.
        /// </summary>
        public GateIOAPI(string restEndpoint, string publicSpotWebsoketEndpoint, string publicFuturesUSDTWebsoketEndpoint, string publicFuturesBTCWebsoketEndpoint)
        {
            RestEndpoint = restEndpoint;
            PublicSpotWebsoketEndpoint = publicSpotWebsoketEndpoint;
            PublicFuturesUSDTWebsoketEndpoint = publicFuturesUSDTWebsoketEndpoint;
            PublicFuturesBTCWebsoketEndpoint = publicFuturesBTCWebsoketEndpoint;

            // The reference is fixed, but its flags stay settable and all start false.
            InstrumentsAvailable = new GateIOProductType();
        }
    }

    internal class GateIOProductType
    {
        public bool UseSpot { get; set; }
        public bool UseUSDTFutures { get; set; }
        public bool UseBTCFutures { get; set; }
    }
}
