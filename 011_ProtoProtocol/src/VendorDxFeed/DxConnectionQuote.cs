/*
 * Declares the callback signatures used to hand trade report, position and fill trade report
 * messages from ProtoProtocol to their handlers.
 */
using TradingPlatform.BusinessLayer;

namespace VendorDxFeed
{
    internal delegate void TradeReportUpdateDelegate(ProtoProtocol.TradeReportMsg tradeReport);

    internal delegate void PositionReceivedDelegate(ProtoProtocol.PositionInfoMsg position);

    internal delegate void FillTradeReceivedDelegate(ProtoProtocol.FillTradeReportMsg fill);
}
