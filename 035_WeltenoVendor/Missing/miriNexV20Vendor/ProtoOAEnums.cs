// Written from the vendor's callers: open-API enums miriNexV20Vendor uses that no file of the repository holds.
// Values are this program's own.
namespace miriNex.ProtoFiles
{
    public enum ProtoOAAccountType { Hedged = 0, Netted = 1, SpreadBetting = 2 }
    public enum ProtoOAAccessRights { FullAccess = 0, CloseOnly = 1, NoTrading = 2, NoLogin = 3 }
    public enum ProtoOAExecutionType { OrderAccepted = 2, OrderFilled = 3, OrderReplaced = 4, OrderCancelled = 5, OrderExpired = 6, OrderRejected = 7, OrderCancelRejected = 8, Swap = 9, DepositWithdraw = 10, OrderPartialFill = 11, BonusDepositWithdraw = 12 }
    public enum ProtoOAOrderType { Market = 1, Limit = 2, Stop = 3, StopLossTakeProfit = 4, MarketRange = 5, StopLimit = 6 }
    public enum ProtoOAQuoteType { Bid = 1, Ask = 2 }
    public enum ProtoOAStopOutStrategy { MostMarginUsedFirst = 0, MostLosingFirst = 1 }
    public enum ProtoOALimitedRiskMarginCalculationStrategy { AccordingToLeverage = 0, AccordingToGsl = 1, AccordingToGslAndLeverage = 2 }
    public enum ProtoOAOrderTriggerMethod { Trade = 1, Opposite = 2, DoubleTrade = 3, DoubleOpposite = 4 }
    public enum ProtoOANotificationType { MarginLevelThreshold1 = 61, MarginLevelThreshold2 = 62, MarginLevelThreshold3 = 63 }
    public enum ProtoOAPositionStatus { PositionStatusOpen = 1, PositionStatusClosed = 2, PositionStatusCreated = 3, PositionStatusError = 4 }
    public enum ProtoOAOrderStatus { OrderStatusAccepted = 1, OrderStatusFilled = 2, OrderStatusRejected = 3, OrderStatusExpired = 4, OrderStatusCancelled = 5 }
    public enum ProtoOADealStatus { Filled = 2, PartiallyFilled = 3, Rejected = 4, InternallyRejected = 5, Error = 6, Missed = 7 }
}

namespace miriNex.ProtoFiles
{
    public enum ProtoOADayOfWeek { None = 0, Monday = 1, Tuesday = 2, Wednesday = 3, Thursday = 4, Friday = 5, Saturday = 6, Sunday = 7 }
}
