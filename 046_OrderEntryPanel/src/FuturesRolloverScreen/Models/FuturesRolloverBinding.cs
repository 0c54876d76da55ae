/*
 * Holds the futures rollover screen's binding keys for connection selection, method, days until
 * expiration and the drawings price adjustment. The adjustment strings equal those in
 * ChartFuturesRolloverBinding.
 */
namespace FuturesRolloverScreen.Models
{
    static class FuturesRolloverBinding
    {
        public const string SELECTED_CONNECTIONS = "selectedConnections";
        public const string SELECT_CONNECTION_COMMAND = "selectConnectionCommand";

        public const string ROLLOVER_METHOD = "rolloverMethod";
        public const string DAYS_TILL_EXPIRATION = "daysTillExpiration";
        public const string DRAWINGS_PRICE_ADJUSTMENT = "drawingsPriceAdjustment";
        public const string DRAWINGS_PRICE_ADJUSTMENT_OFFSET = "drawingsPriceAdjustmentOffset";
        public const string IS_ALL_CONNECTIONS_SELECTED = "isAllConnectionsSelected";
    }
}
