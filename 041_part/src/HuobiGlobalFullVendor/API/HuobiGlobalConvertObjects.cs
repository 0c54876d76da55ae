/*
 * Maps the exchange's codes for derivative orders, triggers, margin modes, spot accounts, contract
 * states, kline periods and spot orders onto enums. Every enum here carries a Json.NET
 * StringEnumConverter, so it is written as a string and can be read from a string or an integer.
 * Where an EnumMember value is given, it is the wire text, and otherwise the member name is used.
 * Description attributes only supply display text through System.ComponentModel and play no part
 * in JSON. Implicit numbering starts at 0 and follows declaration order, so inserting a member
 * shifts the value of every member after it.
 */
using System.Reflection;
using System.Runtime.Serialization;
using System.ComponentModel;

using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using Newtonsoft.Json.Linq;

namespace HuobiGlobalFullVendor.API
{
    [Obfuscation(Exclude = true)]
    [JsonConverter(typeof(StringEnumConverter))]
    internal enum HoubiGlobalDirevativeOrderOffset
    {
        /// <summary>
        /// Only "open" and "close" are accepted, and any other JSON string makes deserialization
        /// throw.
        /// </summary>
        [EnumMember(Value = "open")] Open,
        [EnumMember(Value = "close")] Close,
    }

    /// <summary>
    /// Plain kinds, best-N-level kinds and their IOC or FOK variants share this enum, each with its
    /// own snake_case text; for example, Optimal5_IOC travels as "optimal_5_ioc".
    /// </summary>
    [Obfuscation(Exclude = true)]
    [JsonConverter(typeof(StringEnumConverter))]
    internal enum HoubiGlobalDirevativeOrderPriceType
    {
        [EnumMember(Value = "limit")] Limit,
        [EnumMember(Value = "opponent")] Opponent,
        [EnumMember(Value = "post_only")] PostOnly,
        //闪电平仓− 閃電平倉
        [EnumMember(Value = "lightning")] Lightning,
        //orderbook 5 档最优价− 最優五檔即時成交剩餘轉限價
        [EnumMember(Value = "optimal_5")] Optimal5,
        //orderbook 10 档最优价− 最優十檔即時成交剩餘轉限價
        [EnumMember(Value = "optimal_10")] Optimal10,
        //orderbook 20 档最优价− 最優二十檔即時成交剩餘轉限價
        [EnumMember(Value = "optimal_20")] Optimal20,
        //fok
        [EnumMember(Value = "fok")] FOK,
        //ioc
        [EnumMember(Value = "ioc")] IOC,
        //对手价- ioc
        [EnumMember(Value = "opponent_ioc")] Opponent_IOC,
        //对手价- fok
        [EnumMember(Value = "opponent_fok")] Opponent_FOK,
        //闪电平仓- ioc
        [EnumMember(Value = "lightning_ioc")] Lightning_IOC,
        //最优 5 档- ioc
        [EnumMember(Value = "optimal_5_ioc")] Optimal5_IOC,
        //最优 10 档- ioc
        [EnumMember(Value = "optimal_10_ioc")] Optimal10_IOC,
        //最优 20 档- ioc
        [EnumMember(Value = "optimal_20_ioc")] Optimal20_IOC,
        //闪电平仓- fok
        [EnumMember(Value = "lightning_fok")] Lightning_FOK,
        //最优 5 档- fok
        [EnumMember(Value = "optimal_5_fok")] Optimal5_FOK,
        //最优 10 档- fok
        [EnumMember(Value = "optimal_10_fok")] Optimal10_FOK,
        //最优 20 档- fok
        [EnumMember(Value = "optimal_20_fok")] Optimal20_FOK,
    }

    /// <summary>
    /// Values are pinned to numeric status codes and jump from Cancelled = 7 to Cancelling = 11, so
    /// 8 to 10 name nothing. With no EnumMember, the converter writes names such as
    /// "PartiallyMatched", while an incoming integer 4 still reads as PartiallyMatched.
    /// </summary>
    [Obfuscation(Exclude = true)]
    [JsonConverter(typeof(StringEnumConverter))]
    internal enum HoubiGlobalDirevativeOrderStatus
    {
        //准备提交
        ReadyToSubmit = 1,
        //准备提交
        ReadyToSubmit2 = 2,
        //已提交
        HaveSubmitted = 3,
        //部分成交
        PartiallyMatched = 4,
        //部分成交撤单
        CancelledWithPartiallyMatched = 5,
        //全部成交
        FullyMatched = 6,
        //已撤单
        Cancelled = 7,
        //撤单中
        Cancelling = 11,
    }

    /// <summary>
    /// No member has value 0, so the default of this enum, as in an unset field, matches none of
    /// the four kinds.
    /// </summary>
    [Obfuscation(Exclude = true)]
    [JsonConverter(typeof(StringEnumConverter))]
    internal enum HoubiGlobalDirevativeOrderType
    {
        RequestedOrders = 1,
        CancelledOrders = 2,
        LiquidatedOrders = 3,
        DeliveredOrders = 4,
    }

    /// <summary>
    /// Without EnumMember entries these travel as member names such as "Optimal5", unlike the
    /// "optimal_5" text of the order price type above, so the two enums cannot stand in for each
    /// other on the wire. Values run from OrderPrice = 0 to Optimal30 = 4.
    /// </summary>
    [Obfuscation(Exclude = true)]
    [JsonConverter(typeof(StringEnumConverter))]
    internal enum HoubiGlobalDirevativePlaceOrderPriceType
    {
        OrderPrice,
        Optimal5,
        Optimal10,
        Optimal20,
        Optimal30
    }

    [Obfuscation(Exclude = true)]
    [JsonConverter(typeof(StringEnumConverter))]
    internal enum HoubiGlobalDirevativeTradeTransactionType
    {
        /// <summary>
        /// Implicit numbering makes All 0 and runs to LiquidateShortPositions = 6, and the JSON
        /// text is the member name.
        /// </summary>
        All,

        /// <summary>
        /// 开多
        /// </summary>
        OpenLong,

        /// <summary>
        /// 开空
        /// </summary>
        OpenShorts,

        /// <summary>
        /// 平空仓
        /// </summary>
        CloseShort,

        /// <summary>
        /// 平多仓
        /// </summary>
        CloseLong,

        /// <summary>
        /// 多头仓位被强行平仓
        /// </summary>
        LiquidateLongPositions,

        /// <summary>
        /// 空头仓位被强行平仓
        /// </summary>
        LiquidateShortPositions,
    }

    /// <summary>
    /// Order takes 0 and Cancel is pinned to 2, and the members after it continue from there, so
    /// Success is 3, Fail is 4 and no member has value 1.
    /// </summary>
    [Obfuscation(Exclude = true)]
    [JsonConverter(typeof(StringEnumConverter))]
    internal enum HoubiGlobalDirevativeTriggerEventType
    {
        /// <summary>
        /// order
        /// </summary>
        [EnumMember(Value = "order")] Order,

        [EnumMember(Value = "cancel")] Cancel = 2,

        [EnumMember(Value = "trigger_success")] Success,
        [EnumMember(Value = "trigger_fail")] Fail
    }

    /// <summary>
    /// Codes 1 to 10 are assigned one per member in order, and 0 names none of them. Member names,
    /// spelling included, are the JSON text, so renaming one changes what is written and what is
    /// accepted.
    /// </summary>
    [Obfuscation(Exclude = true)]
    [JsonConverter(typeof(StringEnumConverter))]
    internal enum HoubiGlobalDirevativeTriggerOrderStatus
    {
        ReadyToSubmit = 1,
        Submitted = 2,
        Acceepted = 3,
        PartiallyMatched = 4,
        CancelledWithPartiallyMatched = 5,
        OrderFullyMatched = 6,
        WrongOrder = 7,
        CanceledOrders = 8,
        CancelingOrder = 9,
        Failed = 10,
    }

    /// <summary>
    /// The wire text here is "ge" and "le", while HuobiTriggerCondition carries "gte" and "lte", so
    /// a value of one cannot be serialized in place of the other.
    /// </summary>
    [Obfuscation(Exclude = true)]
    [JsonConverter(typeof(StringEnumConverter))]
    internal enum HoubiGlobalDirevativeTriggerOrderType
    {
        /// <summary>
        /// Price Greater or Equal
        /// </summary>
        [EnumMember(Value = "ge")] GreatOrEqual,

        /// <summary>
        /// Price Less or Equal
        /// </summary>
        [EnumMember(Value = "le")] LessOrEqual
    }

    /// <summary>
    /// Only codes 1 and 2 are named, and the default 0 matches neither.
    /// </summary>
    [Obfuscation(Exclude = true)]
    [JsonConverter(typeof(StringEnumConverter))]
    internal enum HoubiGlobalDirevativeTriggerTransactionType
    {
        PlaceOrders = 1,
        CancelOrders = 2,
    }

    /// <summary>
    /// Here Cross is 0 and Isolated is 1, but in HuobiGlobalSymbolUsdtSwapMarginMode All is 0,
    /// Cross is 1 and Isolated is 2. An integer cast between the two therefore turns Cross into All
    /// and Isolated into Cross.
    /// </summary>
    [Obfuscation(Exclude = true)]
    [JsonConverter(typeof(StringEnumConverter))]
    internal enum HoubiGlobalDirevativeUsdtSwapMarginMode
    {
        Cross = 0,
        Isolated = 1,
    }

    /// <summary>
    /// Lowercase "buy" and "sell" are the wire text, and this type is also the nullable Side of
    /// IHuobiSpotTrade.
    /// </summary>
    [Obfuscation(Exclude = true)]
    [JsonConverter(typeof(StringEnumConverter))]
    internal enum HoubiGlobalSide
    {
        [EnumMember(Value = "buy")] Buy,
        [EnumMember(Value = "sell")] Sell,
    }
    
    [Obfuscation(Exclude = true)]
    [JsonConverter(typeof(StringEnumConverter))]
    internal enum HoubiGlobalSpotAccountState
    {
        [EnumMember(Value = "working")] Working,
        [EnumMember(Value = "lock")] Lock
    }

    /// <summary>
    /// Accounts are read and written by hyphenated text such as "otc-options" or "crypto-loans",
    /// while Description gives the spaced label.
    /// </summary>
    [Obfuscation(Exclude = true)]
    [JsonConverter(typeof(StringEnumConverter))]
    internal enum HoubiGlobalSpotAccountType
    {
        /// <summary>
        /// Unknown has no EnumMember and sits at 0, so an unset field defaults to it and is written
        /// as "Unknown".
        /// </summary>
        Unknown,

        /// <summary>
        /// 现货账户, 可通过 /v1/account/accounts 接口查询
        /// </summary>
        [EnumMember(Value = "spot")]
        [Description("Spot")]
        Spot,

        /// <summary>
        /// 逐仓杠杆账户, 可通过 /v1/account/accounts 接口查询
        /// </summary>
        [EnumMember(Value = "margin")]
        [Description("Margin")]
        Margin,

        /// <summary>
        /// OTC 资产账户, 可通过 /v1/account/accounts 接口查询
        /// </summary>
        [EnumMember(Value = "otc")]
        [Description("Otc")]
        Otc,

        /// <summary>
        /// OTC 期权交易账户, 可通过 /v1/account/accounts 接口查询
        /// </summary>
        [EnumMember(Value = "otc-options")]
        [Description("Otc Options")]
        OtcOptions,

        /// <summary>
        /// HT 收益宝账户
        /// </summary>
        [EnumMember(Value = "minepool")]
        [Description("Minepool")]
        Minepool,

        /// <summary>
        /// ETF 账户, 可通过 /v1/account/accounts 接口查询
        /// </summary>
        [EnumMember(Value = "etf")]
        [Description("ETF")]
        Etf,

        /// <summary>
        /// 借贷账户, 可通过 /v1/account/accounts 接口查询
        /// </summary>
        [EnumMember(Value = "crypto-loans")]
        [Description("Crypto Loans")]
        CryptoLoans,

        /// <summary>
        /// 余币宝账户, 可通过 /v1/account/accounts 接口查询
        /// </summary>
        [EnumMember(Value = "deposit-earning")]
        [Description("Deposit Earning")]
        DepositEarning,

        [EnumMember(Value = "grid-trading")]
        [Description("Grid Trading")]
        GridTrading,

        /// <summary>
        /// 点卡账户
        /// </summary>
        [EnumMember(Value = "point")]
        [Description("Point")]
        Point,

        /// <summary>
        /// 全仓杠杆账户 （只在全仓开放下使用，全仓开放时接口和逐仓杠杆账户相同）
        /// </summary>
        [EnumMember(Value = "super-margin")]
        [Description("Super margin")]
        SuperMargin,

        /// <summary>
        /// The Description text only changes labels, and the JSON value stays "investment".
        /// </summary>
        [EnumMember(Value = "investment")]
        [Description("Investmnet")]
        Investment,

        [EnumMember(Value = "borrow")]
        [Description("Borrow")]
        Borrow,
    }

    /// <summary>
    /// With no EnumMember, the converter writes names such as "PendingListing", not the Description
    /// text "Pending listing". Implicit values run from Delisting = 0 to SuspendingOfTrade = 9.
    /// </summary>
    [Obfuscation(Exclude = true)]
    [JsonConverter(typeof(StringEnumConverter))]
    internal enum HuobiGlobalFutureContractStatus
    {
        //delisting
        [Description("Delisting")] Delisting,
        //listing
        [Description("Listing")] Listing,
        //pending listing
        [Description("Pending listing")] PendingListing,
        //suspension
        [Description("Suspension")] Suspension,
        //suspending of listing
        [Description("Suspending of listing")] SuspendingOfListing,
        //in settlement
        [Description("In settlement")] InSettlement,
        //delivering
        [Description("Delivering")] Delivering,
        //settlement completed
        [Description("Settlement completed")] SettlementCompleted,
        //delivered
        [Description("Delivered")] Delivered,
        //suspending of trade
        [Description("Suspending of trade")] SuspendingOfTrade,
    }

    /// <summary>
    /// Each member carries both a snake_case wire string, such as NextQuarter as "next_quarter",
    /// and a spaced Description for display.
    /// </summary>
    [Obfuscation(Exclude = true)]
    [JsonConverter(typeof(StringEnumConverter))]
    internal enum HuobiGlobalFutureContractType
    {
        //this week
        [Description("This week")]
        [EnumMember(Value = "this_week")]
        ThisWeek,
        //next week
        [Description("Next week")]
        [EnumMember(Value = "next_week")]
        NextWeek,
        //quarter
        [Description("Quarter")]
        [EnumMember(Value = "quarter")]
        Quarter,
        //next quarter
        [Description("Next quarter")]
        [EnumMember(Value = "next_quarter")]
        NextQuarter,
    }

    /// <summary>
    /// Only Tick1 lacks an EnumMember, so it is written as "Tick1", while every other member maps
    /// to period text.
    /// </summary>
    [Obfuscation(Exclude = true)]
    [JsonConverter(typeof(StringEnumConverter))]
    internal enum HuobiGlobalPeriod
    {
        /// <summary>
        /// ⁠ Tick
        /// </summary>
        Tick1,
        [EnumMember(Value = "1min")] Min1,
        [EnumMember(Value = "5min")] Min5,
        [EnumMember(Value = "15min")] Min15,
        [EnumMember(Value = "30min")] Min30,
        /// <summary>
        /// Hour1 travels as "60min", not "1hour", and Month1 as "1mon", so Enum.Parse on that wire
        /// text finds no member and only the converter maps it.
        /// </summary>
        [EnumMember(Value = "60min")] Hour1,
        [EnumMember(Value = "4hour")] Hour4,
        [EnumMember(Value = "1day")] Day1,
        [EnumMember(Value = "1week")] Week1,
        [EnumMember(Value = "1mon")] Month1,
        [EnumMember(Value = "1year")] Year1,
    }

    /// <summary>
    /// Unlike the other margin-mode enum, this one adds All at 0 and has lowercase wire strings.
    /// </summary>
    [Obfuscation(Exclude = true)]
    [JsonConverter(typeof(StringEnumConverter))]
    internal enum HuobiGlobalSymbolUsdtSwapMarginMode
    {
        [EnumMember(Value = "all")] All,
        [EnumMember(Value = "cross")] Cross,
        [EnumMember(Value = "isolated")] Isolated
    }

    #region Spot

    /// <summary>
    /// PreSubmitted, Submitted and PartialFilled take 0, 1 and 2 implicitly, then values jump to
    /// powers of two from Cancelling = 4 to Created = 64. There is no Flags attribute, so ToString
    /// on a combined number such as 12 gives "12", not a list of names.
    /// </summary>
    [Obfuscation(Exclude = true)]
    [JsonConverter(typeof(StringEnumConverter))]
    internal enum HuobiSpotOrderState
    {
        /// <summary>
        /// 准备提交
        /// </summary>
        [EnumMember(Value = "pre-submitted")]
        PreSubmitted,

        /// <summary>
        /// 已提交
        /// </summary>
        [EnumMember(Value = "submitted")]
        Submitted,

        /// <summary>
        /// 部分成交
        /// </summary>
        [EnumMember(Value = "partial-filled")]
        PartialFilled,

        /// <summary>
        /// 撤单中
        /// </summary>
        [EnumMember(Value = "cancelling")]
        Cancelling = 4,

        /// <summary>
        /// 全部成交
        /// </summary>
        [EnumMember(Value = "filled")]
        Filled = 8,

        /// <summary>
        /// 已撤单
        /// </summary>
        [EnumMember(Value = "canceled")]
        Canceled = 16,

        /// <summary>
        /// 部分成交撤单
        /// </summary>
        [EnumMember(Value = "partial-canceled")]
        PartialCanceled = 32,

        [EnumMember(Value = "created")] Created = 64,
    }

    /// <summary>
    /// Only "gtc" and "ioc" are known, and any other time-in-force string fails conversion.
    /// </summary>
    [Obfuscation(Exclude = true)]
    [JsonConverter(typeof(StringEnumConverter))]
    internal enum HuobiSpotOrderTif
    {
        /// <summary>
        /// Good til canceled
        /// </summary>
        [EnumMember(Value = "gtc")]
        GTC,

        /// <summary>
        /// Immediate or cancel
        /// </summary>
        [EnumMember(Value = "ioc")]
        IOC
    }

    /// <summary>
    /// Member names use underscores where the wire text uses hyphens, so BuyLimit_FOK is
    /// "buy-limit-fok" and only the EnumMember value matches the exchange's order type. Values run
    /// from BuyMarket = 0 to SellStopLimit_FOK = 17.
    /// </summary>
    [Obfuscation(Exclude = true)]
    [JsonConverter(typeof(StringEnumConverter))]
    internal enum HuobiSpotOrderType
    {
        /// <summary>
        /// 市价买
        /// </summary>
        [EnumMember(Value = "buy-market")]
        BuyMarket,

        /// <summary>
        /// 市价买（点卡专用）
        /// </summary>
        [EnumMember(Value = "buy-market-grid")]
        BuyMarketGrid,

        /// <summary>
        /// 市价卖
        /// </summary>
        [EnumMember(Value = "sell-market")]
        SellMarket,

        /// <summary>
        /// 市价卖（点卡专用）
        /// </summary>
        [EnumMember(Value = "sell-market-grid")]
        SellMarketGrid,

        /// <summary>
        /// 限价买
        /// </summary>
        [EnumMember(Value = "buy-limit")]
        BuyLimit,

        /// <summary>
        /// 限价买（点卡专用）
        /// </summary>
        [EnumMember(Value = "buy-limit-grid")]
        BuyLimitGrid,

        /// <summary>
        /// 限价卖
        /// </summary>
        [EnumMember(Value = "sell-limit")]
        SellLimit,

        /// <summary>
        /// 限价卖（点卡专用）
        /// </summary>
        [EnumMember(Value = "sell-limit-grid")]
        SellLimitGrid,

        /// <summary>
        /// IOC买单（暂时只接受有”成交数量“限制的下单）
        /// </summary>
        [EnumMember(Value = "buy-ioc")]
        Buy_IOC,

        /// <summary>
        /// IOC卖单（暂时只接受有”成交数量“限制的下单）
        /// </summary>
        [EnumMember(Value = "sell-ioc")]
        Sell_IOC,

        /// <summary>
        /// 限价 maker 买单（如果下单会吃单则取消该单）
        /// </summary>
        [EnumMember(Value = "buy-limit-maker")]
        BuyLimitMaker,

        /// <summary>
        /// 限价maker 卖单（如果下单会吃单则取消该单）
        /// </summary>
        [EnumMember(Value = "sell-limit-maker")]
        SellLimitMaker,

        /// <summary>
        /// 止盈止损买单
        /// </summary>
        [EnumMember(Value = "buy-stop-limit")]
        BuyStopLimit,

        /// <summary>
        /// 止盈止损卖单
        /// </summary>
        [EnumMember(Value = "sell-stop-limit")]
        SellStopLimit,

        /// <summary>
        /// 限价单买单（如果下单不会立刻成交，则取消该单；如果会立刻成交，则撤销该单全部委托）
        /// </summary>
        [EnumMember(Value = "buy-limit-fok")]
        BuyLimit_FOK,

        /// <summary>
        /// 限价单卖单（如果下单不会立刻成交，则取消该单；如果会立刻成交，则撤销该单全部委托）
        /// </summary>
        [EnumMember(Value = "sell-limit-fok")]
        SellLimit_FOK,

        /// <summary>
        /// 止盈止损限价买单（如果下单不会立刻成交，则取消该单；如果会立刻成交，则撤销该单全部委托）
        /// </summary>
        [EnumMember(Value = "buy-stop-limit-fok")]
        BuyStopLimit_FOK,

        /// <summary>
        /// 止盈止损限价卖单（如果下单不会立刻成交，则取消该单；如果会立刻成交，则撤销该单全部委托）
        /// </summary>
        [EnumMember(Value = "sell-stop-limit-fok")]
        SellStopLimit_FOK
    }

    /// <summary>
    /// Unknown is both value 0 and the "unknown" wire string, so an unset state and an explicit
    /// "unknown" from the exchange cannot be told apart.
    /// </summary>
    [Obfuscation(Exclude = true)]
    [JsonConverter(typeof(StringEnumConverter))]
    internal enum HuobiSymbolState
    {
        [EnumMember(Value = "unknown")] Unknown,
        [EnumMember(Value = "not-online")] NotOnline,
        [EnumMember(Value = "pre-online")] PreOnline,
        [EnumMember(Value ="online")] Online,
        [EnumMember(Value = "offline")] Offline,
        [EnumMember(Value = "suspend")] Suspend,
        [EnumMember(Value ="transfer-board")] TransferBoard,
        [EnumMember(Value = "fuse")] Fuse
    }

    #endregion
}
