namespace PoloniexVendor
{
    using Newtonsoft.Json;
    using Newtonsoft.Json.Converters;
    using System;
    using System.ComponentModel;
    using System.Runtime.Serialization;

    /// <summary>
    /// These members take their numeric values from declaration order, so inserting or reordering
    /// members changes them.
    /// </summary>
    internal enum PoloniexRequestState
    {
        None,
        Pending,
        Sent,
        Confirmed,
        Failed
    }

    /// <summary>
    /// The converter reads and writes the EnumMember codes, so an update kind travels as "t", "o"
    /// or "i" rather than as a name or a number.
    /// </summary>
    [JsonConverter(typeof(StringEnumConverter))]
    internal enum PoloniexUpdateType
    {
        [EnumMember(Value="t")]
        Trade,
        [EnumMember(Value="o")]
        OrderBook,
        [EnumMember(Value="i")]
        Initial
    }

    internal enum PoloniexOrderStatus
    {
        New,
        Open,
        PartiallyFilled,
        Filled,
        PendingCancel,
        PartiallyCanceled,
        Canceled,
        Rejected,
        Expired,
        Active = Open
    }

    /// <summary>
    /// Each option is its own bit, so options combine with bitwise OR; None is zero and means no
    /// option, and a new option needs the next unused power of two.
    /// </summary>
    [Flags]
    internal enum PoloniexSubscriptionFlags
    {
        None = 0,
        Ticker = 1,
        OrderBook = 2,
        Trades = 4
    }

#if POLONIEX_WALLET_ACCOUNT_TYPE // the public PoloniexAccountType (PoloniexAccountType.cs) is the one built
    [JsonConverter(typeof(StringEnumConverter))]
    internal enum PoloniexAccountType
    {
        [EnumMember(Value="exchange")]
        Exchange,
        [EnumMember(Value="settlement")]
        Settlement,
        [EnumMember(Value="marginTrade")]
        MarginTrade
    }
#endif

    internal enum PoloniexTimeInForce
    {
        GoodTillCancel,
        ImmediateOrCancel,
        FillOrKill
    }

    [JsonConverter(typeof(StringEnumConverter))]
    internal enum PoloniexSide
    {
        /// <summary>
        /// Being first, None is the default value of an unset side.
        /// </summary>
        [EnumMember(Value="none")]
        None,
        [EnumMember(Value="bid")]
        Bid,
        [EnumMember(Value="ask")]
        Ask,
        [EnumMember(Value="buy")]
        Buy,
        [EnumMember(Value="sell")]
        Sell,
        [EnumMember(Value="long")]
        Long,
        [EnumMember(Value="short")]
        Short
    }

    internal enum PoloniexTransferType
    {
        [Description("Deposit")]
        Deposit,
        [Description("Widthrawal")]
        Withdrawal
    }

    internal enum PoloniexOrderType
    {
        Limit,
        Market,
        ExchangeBUY,
        ExchangeSELL,
        BuyMargin,
        SellMargin,
        ModifyOrder,
        CancelOrder,
        ClosePosition
    }
}
