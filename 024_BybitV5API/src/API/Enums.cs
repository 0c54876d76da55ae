using System.Reflection;
using System.Runtime.Serialization;
using System.Text.Json.Serialization;

namespace BybitV5API.API
{
    #region Converted enums

    /// <summary>
    /// Margin mode
    /// </summary>
    [Obfuscation(Exclude = true)]
    [JsonConverter(typeof(BybitV5API.API.JsonConverters.EnumConverters.JsonEnumMemberStringEnumConverter))]
    public enum BybitMarginMode
    {
        /// <summary>
        /// Cross
        /// </summary>
        [System.ComponentModel.Description("Cross")]
        Cross,
        /// <summary>
        /// Isolated
        /// </summary>
        [System.ComponentModel.Description("Isolated")]
        Isolated
    }

    /// <summary>
    /// Position mode
    /// </summary>
    [Obfuscation(Exclude = true)]
    [JsonConverter(typeof(BybitV5API.API.JsonConverters.EnumConverters.JsonEnumMemberStringEnumConverter))]
    public enum BybitPositionMode
    {
        /// <summary>
        /// One way
        /// </summary>
        [System.ComponentModel.Description("One way")]
        OneWay,
        /// <summary>
        /// Hedge
        /// </summary>
        [System.ComponentModel.Description("Hedge")]
        Hedge
    }

    /// <summary>
    /// API key type
    /// </summary>
    [Obfuscation(Exclude = true)]
    [JsonConverter(typeof(BybitV5API.API.JsonConverters.EnumConverters.JsonEnumMemberStringEnumConverter))]
    public enum BybitApikeyType
    {
        /// <summary>
        /// Personal
        /// </summary>
        [System.ComponentModel.Description("Personal")]
        Personal = 1,
        /// <summary>
        /// Third party application
        /// </summary>
        [System.ComponentModel.Description("Third-Party app")]
        ThirdPartyApp = 2,
    }

    /// <summary>
    /// API key permissions type
    /// </summary>
    [Obfuscation(Exclude = true)]
    [JsonConverter(typeof(BybitV5API.API.JsonConverters.EnumConverters.JsonEnumMemberStringEnumConverter))]
    public enum BybitPermissionType
    {
        /// <summary>
        /// Read and Write
        /// </summary>
        [System.ComponentModel.Description("Read and Write")]
        ReadAndWrite,
        /// <summary>
        /// Read only
        /// </summary>
        [System.ComponentModel.Description("Read only")]
        ReadOnly,
    }

    /// <summary>
    /// Position index
    /// </summary>
    [Obfuscation(Exclude = true)]
    [JsonConverter(typeof(BybitV5API.API.JsonConverters.EnumConverters.JsonEnumMemberStringEnumConverter))]
    public enum BybitPositionIdx
    {
        /// <summary>
        /// These numbers are pinned explicitly, so reordering or inserting members never shifts
        /// them; 0 is the one-way slot and 1 and 2 are the buy and sell sides of a hedge position.
        /// </summary>
        OneWay = 0,
        BuySide = 1,
        SellSide = 2
    }

    /// <summary>
    /// Position status
    /// </summary>
    [Obfuscation(Exclude = true)]
    [JsonConverter(typeof(BybitV5API.API.JsonConverters.EnumConverters.JsonEnumMemberStringEnumConverter))]
    public enum BybitPositionStatus
    {
        /// <summary>
        /// Normal
        /// </summary>
        [EnumMember(Value = "Normal")]
        Normal = 0,
        /// <summary>
        /// Liq. In the lqidation progress
        /// </summary>
        [EnumMember(Value = "Liq")]
        Liq,
        /// <summary>
        /// ADL. In the ADL progress
        /// </summary>
        [EnumMember(Value = "Adl")]
        Adl,
        /// <summary>
        /// Inactive. Position size is zero
        /// </summary>
        [EnumMember(Value = "Inactive")]
        Inactive,
    }

    /// <summary>
    /// Candle period
    /// </summary>
    [Obfuscation(Exclude = true)]
    [JsonConverter(typeof(BybitV5API.API.JsonConverters.EnumConverters.JsonEnumMemberStringEnumConverter))]
    public enum BybitCandlePeriod
    {
        /// <summary>
        /// The EnumMember text, not the member name, is the exchange value for each period. Minute
        /// periods are plain minute counts, so Hour4 is 4 × 60 = "240".
        /// </summary>
        [EnumMember(Value = "1")]
        Min1,
        [EnumMember(Value = "3")]
        Min3,
        [EnumMember(Value = "5")]
        Min5,
        [EnumMember(Value = "15")]
        Min15,
        [EnumMember(Value = "30")]
        Min30,
        [EnumMember(Value = "60")]
        Hour1,
        [EnumMember(Value = "120")]
        Hour2,
        [EnumMember(Value = "240")]
        Hour4,
        [EnumMember(Value = "360")]
        Hour6,
        [EnumMember(Value = "720")]
        Hour12,
        /// <summary>
        /// From one day upward the value switches from a minute count to a single letter.
        /// </summary>
        [EnumMember(Value = "D")]
        Day1,
        [EnumMember(Value = "W")]
        Week1,
        [EnumMember(Value = "M")]
        Month1,
    }


    /// <summary>
    /// Trigger direction for condition order
    /// </summary>
    [Obfuscation(Exclude = true)]
    [JsonConverter(typeof(BybitV5API.API.JsonConverters.EnumConverters.JsonEnumMemberStringEnumConverter))]
    public enum BybitTriggerDirection
    {
        /// <summary>
        /// Trigger when market price rises to triggerPrice
        /// </summary>
        Raise = 1,
        /// <summary>
        /// Trigger when market price falls to triggerPrice
        /// </summary>
        Fall = 2,
    }

    /// <summary>
    /// TP/SL mode
    /// </summary>
    [Obfuscation(Exclude = true)]
    [JsonConverter(typeof(BybitV5API.API.JsonConverters.EnumConverters.JsonEnumMemberStringEnumConverter))]
    public enum BybitTpSlMode
    {
        /// <summary>
        /// UNKNOWN comes first, so it is the zero value, which is what an unset field of this type
        /// holds.
        /// </summary>
        [EnumMember(Value = "UNKNOWN")]
        UNKNOWN,
        /// <summary>
        /// Full position
        /// </summary>
        [EnumMember(Value = "Full")]
        Full,
        /// <summary>
        /// Partial position
        /// </summary>
        [EnumMember(Value = "Partial")]
        Partial,
    }

    /// <summary>
    /// Trigger price type for TP/SL and condition order
    /// </summary>
    [Obfuscation(Exclude = true)]
    [JsonConverter(typeof(BybitV5API.API.JsonConverters.EnumConverters.JsonEnumMemberStringEnumConverter))]
    public enum BybitTpSlTriggerType
    {
        /// <summary>
        /// UNKNOWN is the zero value, so an unset trigger type reads as UNKNOWN rather than
        /// LastPrice.
        /// </summary>
        [EnumMember(Value = "UNKNOWN")]
        UNKNOWN,
        [EnumMember(Value = "LastPrice")]
        LastPrice,
        [EnumMember(Value = "IndexPrice")]
        IndexPrice,
        [EnumMember(Value = "MarkPrice")]
        MarkPrice
    }

    /// <summary>
    /// Order type for TP/SL orders
    /// </summary>
    [Obfuscation(Exclude = true)]
    [JsonConverter(typeof(BybitV5API.API.JsonConverters.EnumConverters.JsonEnumMemberStringEnumConverter))]
    public enum BybitStopOrderType
    {
        /// <summary>
        /// UNKNOWN is the zero value; every real stop order kind follows it.
        /// </summary>
        [EnumMember(Value = "UNKNOWN")]
        UNKNOWN,
        /// <summary>
        /// Take profit order
        /// </summary>
        [EnumMember(Value = "TakeProfit")]
        TakeProfit,
        /// <summary>
        /// Stop Loss order
        /// </summary>
        [EnumMember(Value = "StopLoss")]
        StopLoss,
        /// <summary>
        /// Trailing stop order. Can not be ordered via REST API
        /// </summary>
        [EnumMember(Value = "TrailingStop")]
        TrailingStop,
        /// <summary>
        /// Condition order
        /// </summary>
        [EnumMember(Value = "Stop")]
        Stop,
        /// <summary>
        /// Partial take profit order
        /// </summary>
        [EnumMember(Value = "PartialTakeProfit")]
        PartialTakeProfit,
        /// <summary>
        /// Partial stop loss order
        /// </summary>
        [EnumMember(Value = "PartialStopLoss")]
        PartialStopLoss,
        /// <summary>
        /// TP/SL order for spot order
        /// </summary>
        [EnumMember(Value = "tpslOrder")]
        SpotTpSlOrder,
        /// <summary>
        /// Trailing profit
        /// </summary>
        [EnumMember(Value = "TrailingProft")]
        TrailingProfit
    }

    /// <summary>
    /// Option type
    /// </summary>
    [Obfuscation(Exclude = true)]
    [JsonConverter(typeof(BybitV5API.API.JsonConverters.EnumConverters.JsonEnumMemberStringEnumConverter))]
    public enum BybitOptionType
    {
        /// <summary>
        /// Put is the zero value here, so an unset option type reads as Put.
        /// </summary>
        [EnumMember(Value = "Put")]
        Put,
        [EnumMember(Value = "Call")]
        Call
    }

    /// <summary>
    /// Symbol status
    /// </summary>
    [Obfuscation(Exclude = true)]
    [JsonConverter(typeof(BybitV5API.API.JsonConverters.EnumConverters.JsonEnumMemberStringEnumConverter))]
    public enum BybitSymbolStatus
    {
        /// <summary>
        /// Pre-launch ( for contracts only)
        /// </summary>
        [EnumMember(Value = "PreLaunch")]
        PreLaunch,
        /// <summary>
        /// Normal
        /// </summary>
        [EnumMember(Value = "Trading")]
        Trading,
        /// <summary>
        /// Settling (for contracts only)
        /// </summary>
        [EnumMember(Value = "Settling")]
        Settling,
        /// <summary>
        /// Pre-delivery (Options only)
        /// </summary>
        [EnumMember(Value = "Delivering")]
        Delivering,
        /// <summary>
        /// Closed (for contracts only)
        /// </summary>
        [EnumMember(Value = "Closed")]
        Closed
    }

    /// <summary>
    /// VIP level name
    /// </summary>
    [Obfuscation(Exclude = true)]
    [JsonConverter(typeof(BybitV5API.API.JsonConverters.EnumConverters.JsonEnumMemberStringEnumConverter))]
    public enum BybitVipLevel
    {
        /// <summary>
        /// Unknown is the zero value. The wire texts contain spaces and hyphens, so the member
        /// names cannot stand in for them.
        /// </summary>
        [EnumMember(Value = "Unknown")]
        Unknown,
        [EnumMember(Value = "No VIP")]
        NoVIP,
        [EnumMember(Value = "PRO-1")]
        PRO1,
        [EnumMember(Value = "PRO-2")]
        PRO2,
        [EnumMember(Value = "PRO-3")]
        PRO3,
        [EnumMember(Value = "VIP-1")]
        VIP1,
        [EnumMember(Value = "VIP-2")]
        VIP2,
        [EnumMember(Value = "VIP-3")]
        VIP3,
        [EnumMember(Value = "MM-1")]
        MM1,
        [EnumMember(Value = "MM-2")]
        MM2,
        [EnumMember(Value = "MM-3")]
        MM3,
    }

    /// <summary>
    /// Order status
    /// </summary>
    [Obfuscation(Exclude = true)]
    [JsonConverter(typeof(BybitV5API.API.JsonConverters.EnumConverters.JsonEnumMemberStringEnumConverter))]
    public enum BybitOrderStatus
    {
        /// <summary>
        /// UNKNOWN is the zero value. New members must carry their own EnumMember text, because the
        /// exchange value is matched by that text.
        /// </summary>
        [EnumMember(Value = "UNKNOWN")]
        UNKNOWN,
        [EnumMember(Value = "Created")]
        Created,
        [EnumMember(Value = "New")]
        New,
        [EnumMember(Value = "Rejected")]
        Rejected,
        [EnumMember(Value = "PartiallyFilled")]
        PartiallyFilled,
        [EnumMember(Value = "PartiallyFilledCanceled")]
        PartiallyFilledCanceled,
        [EnumMember(Value = "Filled")]
        Filled,
        /// <summary>
        /// The wire value is spelled "Cancelled", with two l's, and must match exactly.
        /// </summary>
        [EnumMember(Value = "Cancelled")]
        Cancelled,
        [EnumMember(Value = "Untriggered")]
        Untriggered,
        [EnumMember(Value = "Triggered")]
        Triggered,
        [EnumMember(Value = "Deactivated")]
        Deactivated,
        [EnumMember(Value = "Active")]
        Active,
    }

    /// <summary>
    /// Order side
    /// </summary>
    [Obfuscation(Exclude = true)]
    [JsonConverter(typeof(BybitV5API.API.JsonConverters.EnumConverters.JsonEnumMemberStringEnumConverter))]
    public enum BybitSide
    {
        /// <summary>
        /// None is the zero value, so an unset side is neither Buy nor Sell.
        /// </summary>
        [EnumMember(Value = "None")]
        None,
        [EnumMember(Value = "Buy")]
        Buy,
        [EnumMember(Value = "Sell")]
        Sell,
    }

    /// <summary>
    /// Time in force
    /// </summary>
    [Obfuscation(Exclude = true)]
    [JsonConverter(typeof(BybitV5API.API.JsonConverters.EnumConverters.JsonEnumMemberStringEnumConverter))]
    public enum BybitTimeInForce
    {
        /// <summary>
        /// UNKNOWN is the zero value; the real time-in-force values follow.
        /// </summary>
        [EnumMember(Value = "UNKNOWN")]
        UNKNOWN,
        [EnumMember(Value = "GTC")]
        GTC,
        [EnumMember(Value = "IOC")]
        IOC,
        [EnumMember(Value = "FOK")]
        FOK,
        [EnumMember(Value = "PostOnly")]
        PostOnly,
    }
    #endregion

    #region Not converted enums

    /// <summary>
    /// API key account type
    /// </summary>
    public enum BybitApiKeyAccountType
    {
        /// <summary>
        /// Normal
        /// </summary>
        [System.ComponentModel.Description("Normal")]
        Regular = 0,
        /// <summary>
        /// Unified margin
        /// </summary>
        [System.ComponentModel.Description("Unified Margin")]
        UnifiedMargin = 1,
        /// <summary>
        /// Unified trading
        /// </summary>
        [System.ComponentModel.Description("Unified Trading")]
        UnifiedTrading = 2,
    }

    /// <summary>
    /// Subscription type
    /// </summary>
    public enum BybitSubscriptionType
    {
        /// <summary>
        /// Subscription to last price
        /// </summary>
        Last,

        /// <summary>
        /// Subscription to quote
        /// </summary>
        Quote,

        /// <summary>
        /// Subscription to daybar
        /// </summary>
        Daybar,

        /// <summary>
        /// Subscription to mark price
        /// </summary>
        MarkPrice,

        /// <summary>
        /// Subscription to index price
        /// </summary>
        IndexPrice,

        /// <summary>
        /// Subscription to order book depth
        /// </summary>
        OrderBook,

        /// <summary>
        /// Subscription to option underlier price
        /// </summary>
        OptionUnderlyingPrice,
    }

    /// <summary>
    /// Order type
    /// </summary>
    [Obfuscation(Exclude = true)]
    [JsonConverter(typeof(BybitV5API.API.JsonConverters.EnumConverters.JsonEnumMemberStringEnumConverter))]
    public enum BybitOrderType
    {
        /// <summary>
        /// UNKNOWN is the zero value, so an unset order type is neither Market nor Limit.
        /// </summary>
        [EnumMember(Value = "UNKNOWN")]
        UNKNOWN,
        [EnumMember(Value = "Market")]
        Market,
        [EnumMember(Value = "Limit")]
        Limit
    }

    /// <summary>
    /// Symbol type
    /// </summary>
    public enum BybitSymbolType
    {
        /// <summary>
        /// Unknown type
        /// </summary>
        Unknown,

        /// <summary>
        /// Perpetual 
        /// </summary>
        Perpetual,

        /// <summary>
        /// Futures
        /// </summary>
        Futures,

        /// <summary>
        /// Option
        /// </summary>
        Option,

        /// <summary>
        /// Index
        /// </summary>
        Index,

        /// <summary>
        /// Spot
        /// </summary>
        Spot
    }

    /// <summary>
    /// Order filter
    /// </summary>
    [Obfuscation(Exclude = true)]
    [JsonConverter(typeof(BybitV5API.API.JsonConverters.EnumConverters.JsonEnumMemberStringEnumConverter))]
    public enum BybitOrderFilter
    {
        /// <summary>
        /// Active order
        /// </summary>
        [EnumMember(Value = "Order")]
        Order,

        /// <summary>
        /// Conditional order
        /// </summary>
        [EnumMember(Value = "StopOrder")]
        SpotOrder,

        /// <summary>
        /// TP/SL order
        /// </summary>
        [EnumMember(Value = "tpslOrder")]
        TpSlOrder
    }

    /// <summary>
    /// Cancel type
    /// </summary>
    [Obfuscation(Exclude = true)]
    [JsonConverter(typeof(BybitV5API.API.JsonConverters.EnumConverters.JsonEnumMemberStringEnumConverter))]
    public enum BybitCancelType
    {
        /// <summary>
        /// The EnumMember text on each member here comes before its doc comment. The order does not
        /// change what is written or read.
        /// </summary>
        [EnumMember(Value = "UNKNOWN")]

        UNKNOWN,

        /// <summary>
        /// The wire value is the text in the attribute, so renaming a member does not change its
        /// JSON form.
        /// </summary>
        [EnumMember(Value = "CancelByUser")]
        /// <summary>
        /// Order cancelled by user
        /// </summary>
        CancelByUser,

        [EnumMember(Value = "CancelByReduceOnly")]
        /// <summary>
        /// Cancelled by Reduce-only
        /// </summary>
        CancelByReduceOnly,

        [EnumMember(Value = "CancelByPrepareLiq")]
        /// <summary>
        /// Cancelled by prepare position Liq or Admin Deleveraging
        /// </summary>
        CancelByPrepareLiq,

        [EnumMember(Value = "CancelAllBeforeLiq")]
        /// <summary>
        /// Cancelled all open orders before Liq
        /// </summary>
        CancelAllBeforeLiq,

        [EnumMember(Value = "CancelByPrepareAdl")]
        /// <summary>
        /// Cancelled by prepare position ADL
        /// </summary>
        CancelByPrepareAdl,


        /// <summary>
        /// The blank line between the attribute and the member does not detach the attribute; it
        /// still applies to CancelAllBeforeAdl.
        /// </summary>
        [EnumMember(Value = "CancelAllBeforeAdl")]

        /// <summary>
        /// Cancelled all open orders before ADL
        /// </summary>
        CancelAllBeforeAdl,

        [EnumMember(Value = "CancelByAdmin")]
        /// <summary>
        ///Cancelled for other reason
        /// </summary>
        CancelByAdmin,

        [EnumMember(Value = "CancelByTpSlTsClear")]
        /// <summary>
        /// Cancelled due to one cancels other
        /// </summary>
        CancelByTpSlTsClear,

        [EnumMember(Value = "CancelByPzSideCh")]
        /// <summary>
        /// Cancelled due to change SL/TP mode and delete SL and TP orders
        /// </summary>
        CancelByPzSideCh,

        /// <summary>
        /// The attribute still applies to CancelBySmp despite the blank line and the doc comment in
        /// between.
        /// </summary>
        [EnumMember(Value = "CancelBySmp")]

        /// <summary>
        /// Order was cancelled due to stp trigger
        /// </summary>
        CancelBySmp,
    }

    /// <summary>
    /// Unified margin status
    /// </summary>
    [Obfuscation(Exclude = true)]
    [JsonConverter(typeof(BybitV5API.API.JsonConverters.EnumConverters.JsonEnumMemberStringEnumConverter))]
    public enum BybitUnifiedMarginStatus
    {
        /// <summary>
        /// These numbers are set explicitly and 2 has no member, so they must stay pinned;
        /// numbering them implicitly would shift every value after Classic.
        /// </summary>
        Classic = 1,
        UnifiedTradingAccountV1 = 3,
        UnifiedTradingAccountV1Pro = 4,
        UnifiedTradingAccountV2 = 5,
        UnifiedTradingAccountV2Pro = 6,
    }

    /// <summary>
    /// Unified margin mode
    /// </summary>
    [Obfuscation(Exclude = true)]
    [JsonConverter(typeof(BybitV5API.API.JsonConverters.EnumConverters.JsonEnumMemberStringEnumConverter))]
    public enum BybitUnifiedMarginMode
    {
        /// <summary>
        /// These members carry no EnumMember text, unlike most enums in this file.
        /// </summary>
        Regular,
        Portfolio,
        Isolated
    }



    /// <summary>
    /// Open interest period
    /// </summary>
    [Obfuscation(Exclude = true)]
    [JsonConverter(typeof(BybitV5API.API.JsonConverters.EnumConverters.JsonEnumMemberStringEnumConverter))]
    public enum BybitOpenInterestPeriod
    {
        /// <summary>
        /// Unlike BybitCandlePeriod, open interest periods use unit suffixes ("5min", "1h", "1d"),
        /// so the two enums cannot share wire values.
        /// </summary>
        [EnumMember(Value = "5min")]
        Min5,
        [EnumMember(Value = "15min")]
        Min15,
        [EnumMember(Value = "30min")]
        Min30,
        [EnumMember(Value = "1h")]
        Hour1,
        [EnumMember(Value = "4h")]
        Hour4,
        [EnumMember(Value = "1d")]
        Day1,
    }

    /// <summary>
    /// Contract type
    /// </summary>
    [Obfuscation(Exclude = true)]
    [JsonConverter(typeof(BybitV5API.API.JsonConverters.EnumConverters.JsonEnumMemberStringEnumConverter))]
    public enum BybitContractType
    {
        /// <summary>
        /// Each contract type maps to its own EnumMember text. The member order decides only the
        /// numeric values.
        /// </summary>
        [EnumMember(Value = "InversePerpetual")]
        InversePerpetual,

        [EnumMember(Value = "LinearPerpetual")]
        LinearPerpetual,

        [EnumMember(Value = "LinearFutures")]
        LinearFutures,

        [EnumMember(Value = "InverseFutures")]
        InverseFutures
    }

    /// <summary>
    /// Operation result category
    /// </summary>
    [Obfuscation(Exclude = true)]
    [JsonConverter(typeof(BybitV5API.API.JsonConverters.EnumConverters.JsonEnumMemberStringEnumConverter))]
    public enum BybitCategory
    {
        /// <summary>
        /// Spot
        /// </summary>
        [EnumMember(Value = "spot")]
        Spot,

        /// <summary>
        /// Linear
        /// </summary>
        [EnumMember(Value = "linear")]
        Linear,

        /// <summary>
        /// Inverse
        /// </summary>
        [EnumMember(Value = "inverse")]
        Inverse,

        /// <summary>
        /// Option
        /// </summary>
        [EnumMember(Value = "option")]
        Option
    }

    /// <summary>
    /// Price type for historical candles
    /// </summary>
    public enum BybitCandleHistoryType
    {
        /// <summary>
        /// Last price
        /// </summary>
        Last,
        /// <summary>
        /// Mark price
        /// </summary>
        Mark,
        /// <summary>
        /// Index price
        /// </summary>
        Index,
        /// <summary>
        /// Premium index
        /// </summary>
        PremiumIndex,
    }

    

    #endregion
}
