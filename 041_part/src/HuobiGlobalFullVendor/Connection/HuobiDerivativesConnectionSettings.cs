/*
 * Adds WebSocket addresses for index kline data and system status updates to the base connection
 * settings. Both strings are parsed into Uri objects only after the base constructor has parsed
 * its own addresses.
 */
namespace HuobiGlobalFullVendor.Connection {
    internal class HuobiDerivativesConnectionSettings : HuobiConnectionSettings {
        public System.Uri IndexKlineDataWss { get; private set; }
        public System.Uri SystemStatusUpdateWss { get; private set; }

        public HuobiDerivativesConnectionSettings(string restEndpoint, string marketDataWss, string tradingWss, string indexKlineDataWss, string systemStatusUpdateWss, string connectionName, string apiKey = null, string secretKey = null) : base(restEndpoint, marketDataWss, tradingWss, connectionName, apiKey, secretKey) {
            IndexKlineDataWss = new System.Uri(indexKlineDataWss);
            SystemStatusUpdateWss = new System.Uri(systemStatusUpdateWss);
        }
    }
}
