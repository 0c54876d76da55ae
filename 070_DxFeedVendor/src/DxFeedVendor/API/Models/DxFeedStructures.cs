using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace DxFeedVendor.API.Models
{
    /// <summary>
    /// BasePeriod type for DxFeed.
    /// </summary>
    enum DxFeedBasePeriod
    {
        [global::System.Runtime.Serialization.EnumMember(Value = "tick")]
        Tick,
        [global::System.Runtime.Serialization.EnumMember(Value = "s")]
        Second,
        [global::System.Runtime.Serialization.EnumMember(Value = "m")]
        Minute,
        [global::System.Runtime.Serialization.EnumMember(Value = "h")]
        Hour,
        [global::System.Runtime.Serialization.EnumMember(Value = "d")]
        Day,
        [global::System.Runtime.Serialization.EnumMember(Value = "w")]
        Week,
        [global::System.Runtime.Serialization.EnumMember(Value = "mo")]
        Month,
        /// <summary>
        /// The "o" code stands for standard option expiration; this name is used as written
        /// elsewhere.
        /// </summary>
        [global::System.Runtime.Serialization.EnumMember(Value = "o")]
        StandartOptionExporation,
        /// <summary>
        /// Year carries no EnumMember value, so its text form is the member name rather than a
        /// short code like the others.
        /// </summary>
        Year,
        /// <summary>
        /// Not supported by TradingPlatform.
        /// </summary>
        [global::System.Runtime.Serialization.EnumMember(Value = "v")]
        Volume,
        /// <summary>
        /// Not supported by TradingPlatform.
        /// </summary>
        [global::System.Runtime.Serialization.EnumMember(Value = "p")]
        Price,
    }

    enum DxFeedCandleClosePriceType
    {
        Settlement,
        Last
    }

    /// <summary>
    /// StringEnumConverter reads and writes the EnumMember values, so "OK" and "TIMED_OUT" map to
    /// Ok and TimeOut.
    /// </summary>
    [global::Newtonsoft.Json.JsonConverter(typeof(global::Newtonsoft.Json.Converters.StringEnumConverter))]
    enum DxFeedResponceStatus
    {
        /// <summary>
        /// Undefined is the default value and has no wire string, so it marks a status that was
        /// never set.
        /// </summary>
        Undefined,
        [global::System.Runtime.Serialization.EnumMember(Value = "OK")]
        Ok,
        [global::System.Runtime.Serialization.EnumMember(Value = "TIMED_OUT")]
        TimeOut
    }

    enum DxFeedScreenerValueType
    {
        [global::System.Runtime.Serialization.EnumMember(Value = "number")]
        Number,
        [global::System.Runtime.Serialization.EnumMember(Value = "string")]
        String
    }

    enum DxFeedSubscribeType
    {
        Trade,
        Quote,
        Level2,
        Daybar
    }

    /// <summary>
    /// "Option expiration style. Unknown if no style is specified or cannot be determined from available data."
    /// </summary>
    enum DxFeedOptionExpirationStyle
    {
        [global::System.Runtime.Serialization.EnumMember(Value = "Unknown")]
        Unknown,
        [global::System.Runtime.Serialization.EnumMember(Value = "European")]
        European,
        [global::System.Runtime.Serialization.EnumMember(Value = "American")]
        American
    }

    /// <summary>
    /// Determines the type of the price sent in t. Contains:
    /// "last" for last price,
    /// "bid" for NBBO bid price,
    /// "ask" for NBBO ask price,
    /// "mark" for theoretical market price.
    /// The type of the default price is last.
    /// Since 1.142
    /// </summary>
    enum DxFeedPriceType
    {
        [global::System.Runtime.Serialization.EnumMember(Value = "last")]
        Last,
        [global::System.Runtime.Serialization.EnumMember(Value = "bid")]
        Bid,
        [global::System.Runtime.Serialization.EnumMember(Value = "ask")]
        Ask,
        [global::System.Runtime.Serialization.EnumMember(Value = "mark")]
        Mark,
        /// <summary>
        /// Settlement uses "s" rather than a full word, unlike the other price types, so rename
        /// carefully.
        /// </summary>
        [global::System.Runtime.Serialization.EnumMember(Value = "s")]
        Settlement
    }

    /// <summary>
    /// Each value selects a tickdata sourceType string sent with the request; General is the
    /// default value.
    /// </summary>
    enum DxFeedTickDataType
    {
        /// <summary>
        /// Get tickdata for sourceType='tickdata'.
        /// </summary>
        [global::System.Runtime.Serialization.EnumMember(Value = "tickdata")]
        General,
        /// <summary>
        /// Eurex data is requested with sourceType 'tickdata-ffm'.
        /// </summary>
        [global::System.Runtime.Serialization.EnumMember(Value = "tickdata-ffm")]
        Eurex,
        /// <summary>
        /// Get tickdata for sourceType='tickdata-lon'.
        /// </summary>
        [global::System.Runtime.Serialization.EnumMember(Value = "tickdata-lon")]
        CboeEu,
        /// <summary>
        /// Bist data is requested with sourceType 'tickdata-ist'.
        /// </summary>
        [global::System.Runtime.Serialization.EnumMember(Value = "tickdata-ist")]
        Bist,
    }

    enum DxFeedDomAggregation
    {
        MarketByOrder,
        MarketByPrice
    }

    /// <summary>
    /// The EnumMember strings match the member names, so renaming a member requires keeping the
    /// attribute value.
    /// </summary>
    enum DxFeedCandledataRecordType
    {
        [global::System.Runtime.Serialization.EnumMember(Value = "Candle")]
        Candle,
        [global::System.Runtime.Serialization.EnumMember(Value = "TimeAndSale")]
        TimeAndSale
    }
}
