/*
 * Carries the status of one market-data subscription as a protobuf-net message. It names the
 * contract and level it refers to, gives a numeric status code, and has a set of optional flags
 * that say which kinds of data the subscription includes. Required members are always written.
 * Each optional scalar or string keeps a nullable backing field, so a false, zero or empty value
 * can still be told apart from one never set, through the matching ShouldSerialize method that
 * protobuf-net calls before writing. Reset methods return a member to unset, and fields the class
 * does not declare survive a read and write through the extension object.
 */
using ProtoBuf;
using System;
using System.ComponentModel;
using Shared1;

namespace MarketData2
{
    [ProtoContract()]
    public class MarketDataSubscriptionStatus : ProtoBuf.IExtensible
    {
        /// <summary>
        /// Holds unknown fields met while reading, so they are written back out on serialization
        /// instead of being dropped; it stays null until the library asks for it with
        /// createIfMissing set to true.
        /// </summary>
        private ProtoBuf.IExtension __pbn__extensionData;
    /// <summary>
    /// Explicit interface implementation, so the extension object is reachable only through
    /// IExtensible and not among the class's own public members.
    /// </summary>
    IExtension ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
            => ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);

        /// <summary>
        /// Required members are written even when their value is zero, because IsRequired turns off
        /// protobuf-net's usual omission of default values.
        /// </summary>
        [ProtoMember(1, IsRequired = true, Name = @"contract_id")]
        public uint ContractId { get; set; }

        /// <summary>
        /// Stored as a plain uint rather than as the nested StatusCode enum, so it can carry
        /// numbers the enum does not name; compare it by casting, for example
        /// (StatusCode)status_code == StatusCode.StatusCodeAccessDenied when the value is 103.
        /// </summary>
        [ProtoMember(2, IsRequired = true)]
        public uint status_code { get; set; }

        [ProtoMember(3, IsRequired = true, Name = @"level")]
        public uint Level { get; set; }

        /// <summary>
        /// Null means the text was never set; the getter hides this by returning an empty string
        /// instead.
        /// </summary>
        private string __pbn__TextMessage;
        [ProtoMember(4, IsRequired = false, Name = @"text_message")]
        [DefaultValue("")]
        [Obsolete]
        public string TextMessage
        {
            get => __pbn__TextMessage ?? "";
            set => __pbn__TextMessage = value;
        }
        /// <summary>
        /// Checks the backing field, not the visible value, so text explicitly set to an empty
        /// string still writes tag 4, while text never set writes nothing.
        /// </summary>
        public bool ShouldSerializeTextMessage() => __pbn__TextMessage != null;
        public void ResetTextMessage() => __pbn__TextMessage = null;

        /// <summary>
        /// Tag 18 sits among lower tags here; only the tag number matters on the wire, so members
        /// can be reordered in source freely, but changing a number breaks compatibility with
        /// existing senders. Left null, the member is not written.
        /// </summary>
        [ProtoMember(18, IsRequired = false, Name = @"details")]
        public Shared1.Text Details { get; set; }

        /// <summary>
        /// Every Included flag follows this pattern: the getter reports false both when unset and
        /// when sent as false, so a caller that must know whether the sender gave the flag at all
        /// has to call its ShouldSerialize method.
        /// </summary>
        private bool? __pbn__PastQuotesIncluded;
        [ProtoMember(6, IsRequired = false, Name = @"past_quotes_included")]
        public bool PastQuotesIncluded
        {
            get => __pbn__PastQuotesIncluded ?? default(bool);
            set => __pbn__PastQuotesIncluded = value;
        }
        public bool ShouldSerializePastQuotesIncluded() => __pbn__PastQuotesIncluded != null;
        /// <summary>
        /// Puts the flag back to unset, so it is left out of the next serialization instead of
        /// being written as false.
        /// </summary>
        public void ResetPastQuotesIncluded() => __pbn__PastQuotesIncluded = null;

        private bool? __pbn__SessionMarketValuesIncluded;
        [ProtoMember(10, IsRequired = false, Name = @"session_market_values_included")]
        public bool SessionMarketValuesIncluded
        {
            get => __pbn__SessionMarketValuesIncluded ?? default(bool);
            set => __pbn__SessionMarketValuesIncluded = value;
        }
        public bool ShouldSerializeSessionMarketValuesIncluded() => __pbn__SessionMarketValuesIncluded != null;
        public void ResetSessionMarketValuesIncluded() => __pbn__SessionMarketValuesIncluded = null;

        private bool? __pbn__YieldsIncluded;
        [ProtoMember(9, IsRequired = false, Name = @"yields_included")]
        public bool YieldsIncluded
        {
            get => __pbn__YieldsIncluded ?? default(bool);
            set => __pbn__YieldsIncluded = value;
        }
        public bool ShouldSerializeYieldsIncluded() => __pbn__YieldsIncluded != null;
        public void ResetYieldsIncluded() => __pbn__YieldsIncluded = null;

        private bool? __pbn__SourcePriceIncluded;
        [ProtoMember(11, IsRequired = false, Name = @"source_price_included")]
        public bool SourcePriceIncluded
        {
            get => __pbn__SourcePriceIncluded ?? default(bool);
            set => __pbn__SourcePriceIncluded = value;
        }
        public bool ShouldSerializeSourcePriceIncluded() => __pbn__SourcePriceIncluded != null;
        public void ResetSourcePriceIncluded() => __pbn__SourcePriceIncluded = null;

        private bool? __pbn__RequestsForQuotationIncluded;
        [ProtoMember(12, IsRequired = false, Name = @"requests_for_quotation_included")]
        public bool RequestsForQuotationIncluded
        {
            get => __pbn__RequestsForQuotationIncluded ?? default(bool);
            set => __pbn__RequestsForQuotationIncluded = value;
        }
        public bool ShouldSerializeRequestsForQuotationIncluded() => __pbn__RequestsForQuotationIncluded != null;
        public void ResetRequestsForQuotationIncluded() => __pbn__RequestsForQuotationIncluded = null;

        private bool? __pbn__TradeAttributesIncluded;
        [ProtoMember(13, IsRequired = false, Name = @"trade_attributes_included")]
        public bool TradeAttributesIncluded
        {
            get => __pbn__TradeAttributesIncluded ?? default(bool);
            set => __pbn__TradeAttributesIncluded = value;
        }
        public bool ShouldSerializeTradeAttributesIncluded() => __pbn__TradeAttributesIncluded != null;
        public void ResetTradeAttributesIncluded() => __pbn__TradeAttributesIncluded = null;

        private bool? __pbn__MarketStateIncluded;
        [ProtoMember(14, IsRequired = false, Name = @"market_state_included")]
        public bool MarketStateIncluded
        {
            get => __pbn__MarketStateIncluded ?? default(bool);
            set => __pbn__MarketStateIncluded = value;
        }
        public bool ShouldSerializeMarketStateIncluded() => __pbn__MarketStateIncluded != null;
        public void ResetMarketStateIncluded() => __pbn__MarketStateIncluded = null;

        private bool? __pbn__OffMarketTradesIncluded;
        [ProtoMember(16, IsRequired = false, Name = @"off_market_trades_included")]
        public bool OffMarketTradesIncluded
        {
            get => __pbn__OffMarketTradesIncluded ?? default(bool);
            set => __pbn__OffMarketTradesIncluded = value;
        }
        public bool ShouldSerializeOffMarketTradesIncluded() => __pbn__OffMarketTradesIncluded != null;
        public void ResetOffMarketTradesIncluded() => __pbn__OffMarketTradesIncluded = null;

        private bool? __pbn__CurrencyRateIncluded;
        [ProtoMember(17, IsRequired = false, Name = @"currency_rate_included")]
        public bool CurrencyRateIncluded
        {
            get => __pbn__CurrencyRateIncluded ?? default(bool);
            set => __pbn__CurrencyRateIncluded = value;
        }
        public bool ShouldSerializeCurrencyRateIncluded() => __pbn__CurrencyRateIncluded != null;
        public void ResetCurrencyRateIncluded() => __pbn__CurrencyRateIncluded = null;

        /// <summary>
        /// Unset reads as 0, so a status for request 0 and a status with no request id look the
        /// same through the getter; ShouldSerializeRequestId tells them apart.
        /// </summary>
        private uint? __pbn__RequestId;
        [ProtoMember(15, IsRequired = false, Name = @"request_id")]
        public uint RequestId
        {
            get => __pbn__RequestId ?? default(uint);
            set => __pbn__RequestId = value;
        }
        public bool ShouldSerializeRequestId() => __pbn__RequestId != null;
        public void ResetRequestId() => __pbn__RequestId = null;

        private string __pbn__ContributorId;
        [ProtoMember(8, IsRequired = false, Name = @"contributor_id")]
        [DefaultValue("")]
        public string ContributorId
        {
            get => __pbn__ContributorId ?? "";
            set => __pbn__ContributorId = value;
        }
        public bool ShouldSerializeContributorId() => __pbn__ContributorId != null;
        public void ResetContributorId() => __pbn__ContributorId = null;

        /// <summary>
        /// Like status_code, a raw uint; the shown code defines no enum for its values.
        /// </summary>
        private uint? __pbn__ActualDomSubscriptionType;
        [ProtoMember(19, IsRequired = false, Name = @"actual_dom_subscription_type")]
        public uint ActualDomSubscriptionType
        {
            get => __pbn__ActualDomSubscriptionType ?? default(uint);
            set => __pbn__ActualDomSubscriptionType = value;
        }
        public bool ShouldSerializeActualDomSubscriptionType() => __pbn__ActualDomSubscriptionType != null;
        public void ResetActualDomSubscriptionType() => __pbn__ActualDomSubscriptionType = null;

        private bool? __pbn__PremiumIncluded;
        [ProtoMember(20, IsRequired = false, Name = @"premium_included")]
        public bool PremiumIncluded
        {
            get => __pbn__PremiumIncluded ?? default(bool);
            set => __pbn__PremiumIncluded = value;
        }
        public bool ShouldSerializePremiumIncluded() => __pbn__PremiumIncluded != null;
        public void ResetPremiumIncluded() => __pbn__PremiumIncluded = null;

        /// <summary>
        /// Names the numbers status_code may carry: 0 and 1 stand apart from the run that starts at
        /// 101, and the numbers jump from 107 to 110. The ProtoEnum name is the schema name, while
        /// the number is what travels on the wire.
        /// </summary>
        [ProtoContract()]
        public enum StatusCode
        {
            [ProtoEnum(Name = @"STATUS_CODE_SUCCESS")]
            StatusCodeSuccess = 0,
            [ProtoEnum(Name = @"STATUS_CODE_DISCONNECTED")]
            StatusCodeDisconnected = 1,
            [ProtoEnum(Name = @"STATUS_CODE_FAILURE")]
            StatusCodeFailure = 101,
            [ProtoEnum(Name = @"STATUS_CODE_INVALID_PARAMS")]
            StatusCodeInvalidParams = 102,
            [ProtoEnum(Name = @"STATUS_CODE_ACCESS_DENIED")]
            StatusCodeAccessDenied = 103,
            [ProtoEnum(Name = @"STATUS_CODE_DELETED")]
            StatusCodeDeleted = 104,
            [ProtoEnum(Name = @"STATUS_CODE_SUBSCRIPTION_LIMIT_VIOLATION")]
            StatusCodeSubscriptionLimitViolation = 105,
            [ProtoEnum(Name = @"STATUS_CODE_CONTRIBUTOR_REQUIRED")]
            StatusCodeContributorRequired = 106,
            [ProtoEnum(Name = @"STATUS_CODE_SUBSCRIPTION_RATE_LIMIT_VIOLATION")]
            StatusCodeSubscriptionRateLimitViolation = 107,
            [ProtoEnum(Name = @"STATUS_CODE_NOT_SUPPORTED")]
            StatusCodeNotSupported = 110,
        }
    }
}
