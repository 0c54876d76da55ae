// Stands in for: the enums of the broker's C# SDK (Alpaca.Markets) that 039_AlpacaVendor uses. Their JSON texts are
// the snake_case names (or the named text) of the broker's REST and stream messages.
using System.Text.Json.Serialization;

namespace Alpaca.Markets;

public enum AssetClass { UsEquity, UsOption, Crypto }

public enum AssetStatus { Active, Inactive }

public enum Exchange
{
    Unknown,
    [JsonStringEnumMemberName("AMEX")] Amex,
    [JsonStringEnumMemberName("ARCA")] Arca,
    [JsonStringEnumMemberName("BATS")] Bats,
    [JsonStringEnumMemberName("NYSE")] Nyse,
    [JsonStringEnumMemberName("NASDAQ")] Nasdaq,
    [JsonStringEnumMemberName("NYSEARCA")] NyseArca,
    [JsonStringEnumMemberName("OTC")] Otc,
    [JsonStringEnumMemberName("CRYPTO")] Crypto
}

public enum MarketDataFeed { Iex, Sip, Otc }

public enum Adjustment { Raw, SplitsOnly, DividendsOnly, All }

public enum AuthStatus { Authorized, Unauthorized, TooManyConnections }

public enum OrderSide { Buy, Sell }

public enum OrderType { Market, Stop, Limit, StopLimit, TrailingStop }

public enum OrderClass
{
    Simple,
    Bracket,
    [JsonStringEnumMemberName("oto")] OneTriggersOther
}

public enum TimeInForce { Day, Gtc, Opg, Cls, Ioc, Fok }

public enum OrderStatus
{
    New, PartiallyFilled, Filled, DoneForDay, Canceled, Expired, Replaced, PendingCancel, PendingReplace, Accepted,
    PendingNew, AcceptedForBidding, Stopped, Rejected, Suspended, Calculated, Held, Fill
}

public enum OrderStatusFilter { Open, Closed, All }

public enum PositionSide { Long, Short }

public enum TradeEvent
{
    New, PartialFill, Fill, Canceled, PartialCanceled, Expired, DoneForDay, Replaced, Rejected, PendingNew, Stopped,
    PendingCancel, PendingReplace, Calculated, Suspended, OrderReplaceRejected, OrderCancelRejected
}

public enum OptionType { Call, Put }

public enum AccountActivityType
{
    [JsonStringEnumMemberName("FILL")] Fill,
    [JsonStringEnumMemberName("TRANS")] Transaction,
    [JsonStringEnumMemberName("DIV")] Dividend,
    [JsonStringEnumMemberName("FEE")] Fee
}

public enum FillType { Fill, PartialFill }

public enum SortDirection
{
    [JsonStringEnumMemberName("asc")] Ascending,
    [JsonStringEnumMemberName("desc")] Descending
}

public enum BarTimeFrameUnit { Minute, Hour, Day, Week, Month }
