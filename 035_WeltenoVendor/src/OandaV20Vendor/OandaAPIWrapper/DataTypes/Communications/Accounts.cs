/*
 * Declares the request and response shapes for the Oanda v20 REST API, read and written with
 * System.Text.Json, whose JsonPropertyName attributes tie each property to its camelCase JSON
 * field. The types hold data only. A JSON field absent from a response leaves its property at the
 * default: null for references and 0 for numbers.
 */
using System.Collections.Generic;
using System.Text.Json.Serialization;

namespace OandaV20Vendor.OandaAPIWrapper.DataTypes.Communications
{
    internal sealed class AccountConfigurationRequest
    {
        [JsonPropertyName("alias")]
        public string alias { get; set; }
        /// <summary>
        /// Nullable so a request can carry no margin rate; with default serializer options a null
        /// is still written as JSON null.
        /// </summary>
        [JsonPropertyName("marginRate")] public double? marginRate { get; set; }
    }

    internal sealed class AccountChangesResponce
    {
        [JsonPropertyName("state")]
        public AccountState State { get; set; }
        /// <summary>
        /// Here lastTransactionID is a string, while most responses below read it into long, which
        /// needs a JSON number unless the serializer options accept quoted numbers.
        /// </summary>
        [JsonPropertyName("lastTransactionID")]
        public string LastTransactionId { get; set; }
    }

    internal sealed class AccountDetailsResponce
    {
        [JsonPropertyName("account")]
        public AccountDetails Account { get; set; }
        [JsonPropertyName("lastTransactionID")]
        public long LastTransactionId { get; set; }
    }

    internal sealed class AccountsResponce
    {
        [JsonPropertyName("accounts")]
        public List<AccountOanda> Accounts { get; set; }
    }

    internal sealed class AccountSummaryResponce
    {
        [JsonPropertyName("account")] public AccountSummaryOanda Account { get; set; }
        [JsonPropertyName("lastTransactionID")]
        public long LastTransactionId { get; set; }
    }

    /// <summary>
    /// Granularity is kept as the raw string the API returns rather than mapped to an enum.
    /// </summary>
    internal sealed class CandlesResponse
    {
        [JsonPropertyName("candles")]
        public List<Candle> Candles { get; set; }
        [JsonPropertyName("granularity")] public string Granularity { get; set; }
    }

    internal sealed class InstrumentsResponce
    {
        [JsonPropertyName("instruments")]
        public List<InstrumentOanda> Instruments { get; set; }
    }

    internal sealed class OrderCreateResponce
    {
        /// <summary>
        /// Each transaction is filled only when the response carries it, so callers test for null
        /// to learn whether the order was filled, cancelled or reissued.
        /// </summary>
        [JsonPropertyName("orderCreateTransaction")]
        public Transaction OrderCreateTransaction { get; set; }
        [JsonPropertyName("orderFillTransaction")]
        public Transaction OrderFillTransaction { get; set; }
        [JsonPropertyName("orderCancelTransaction")]
        public Transaction OrderCancelTransaction { get; set; }
        [JsonPropertyName("orderReissueTransaction")]
        public Transaction OrderReissueTransaction { get; set; }
        [JsonPropertyName("orderReissueRejectTransaction")]
        public Transaction OrderReissueRejectTransaction { get; set; }
        [JsonPropertyName("relatedTransactionIDs")]
        public List<string> RelatedTransactionIDs { get; set; }
        /// <summary>
        /// A string here as well, unlike the long used by the other order and trade responses.
        /// </summary>
        [JsonPropertyName("lastTransactionID")]
        public string LastTransactionID { get; set; }
    }

    internal sealed class OrdersResponce
    {
        /// <summary>
        /// The attribute still applies to Orders across the blank line that follows it.
        /// </summary>
        [JsonPropertyName("orders")]

        public List<OrderOanda> Orders { get; set; }
        [JsonPropertyName("lastTransactionID")]
        public long LastTransactionId { get; set; }
    }

    internal sealed class SingleOrderResponce
    {
        [JsonPropertyName("order")]
        public OrderOanda Order { get; set; }
        [JsonPropertyName("lastTransactionID")]
        public long LastTransactionId { get; set; }
    }
    internal sealed class SingleTradeResponce
    {
        [JsonPropertyName("trade")]
        public TradeOanda Trade { get; set; }
        [JsonPropertyName("lastTransactionID")]
        public long LastTransactionId { get; set; }
    }

    internal sealed class TradesResponce
    {
        [JsonPropertyName("trades")]
        public List<TradeOanda> Trades { get; set; }
        [JsonPropertyName("lastTransactionID")]
        public long LastTransactionId { get; set; }
    }

    internal sealed class TransactionsResponse
    {
        [JsonPropertyName("transactions")]
        public List<Transaction> Transactions { get; set; }
        [JsonPropertyName("lastTransactionID")]
        public long LastTransactionId { get; set; }
    }

    internal sealed class SingleTransactionResponce
    {
        [JsonPropertyName("transaction")]
        public Transaction Transaction { get; set; }
        [JsonPropertyName("lastTransactionID")]
        public long LastTransactionId { get; set; }
    }
}
