/*
 * Deserialization target for one derivative order as Json.NET reads it: each JSON key binds either
 * through a pass-through property over a private field or straight onto a public field. Three
 * computed members turn raw values into usable ones. IsTpSl compares the raw byte with 1.
 * CreateTime takes created_at, falls back to create_date, and converts through TimeHelper.
 * UpdateTime converts update_time but stays nullable.
 */
using Newtonsoft.Json;
using NativeDerivativeTrade = 낰.DerivativeTrade;

namespace HuobiGlobalFullVendor.API.Models;

internal class NativeDerivativeOrder
{
    private string symbol;
    private string contractCode;
    private double volume;
    private double price;
    private HoubiGlobalDirevativeOrderPriceType orderPriceType;
    private HoubiGlobalDirevativeOrderType orderType;
    private HoubiGlobalSide side;
    private HoubiGlobalDirevativeOrderOffset offset;
    private string orderId;
    private string clientOrderId;
    private double tradeVolume;
    private double fee;
    private string feeAsset;
    /// <summary>
    /// Nullable so that a null or missing trade_avg_price stays null instead of reading as a zero
    /// price.
    /// </summary>
    private double? tradeAvgPrice;
    private HoubiGlobalDirevativeOrderStatus status;
    private long canceledAt;
    /// <summary>
    /// Raw flag bound directly by Json.NET; read it through IsTpSl rather than comparing it
    /// elsewhere.
    /// </summary>
    [JsonProperty("is_tpsl")] public byte isTpSl;
    /// <summary>
    /// Left null when the message has no trade array, so callers must check before iterating.
    /// </summary>
    private NativeDerivativeTrade[]? trades;
    [JsonProperty("created_at")] public long? createdAt;
    [JsonProperty("create_date")] public long? createDate;
    [JsonProperty("update_time")] internal long? updateTime;

    [JsonProperty("symbol")]
    public string Symbol
    {
        get => symbol;
        set => symbol = value;
    }

    [JsonProperty("contract_code")]
    public string ContractCode
    {
        get => contractCode;
        set => contractCode = value;
    }

    [JsonProperty("volume")]
    public double Volume
    {
        get => volume;
        set => volume = value;
    }

    [JsonProperty("price")]
    public double Price
    {
        get => price;
        set => price = value;
    }

    [JsonProperty("order_price_type")]
    public HoubiGlobalDirevativeOrderPriceType OrderPriceType
    {
        get => orderPriceType;
        set => orderPriceType = value;
    }

    [JsonProperty("order_type")]
    public HoubiGlobalDirevativeOrderType OrderType
    {
        get => orderType;
        set => orderType = value;
    }

    [JsonProperty("direction")]
    public HoubiGlobalSide Side
    {
        get => side;
        set => side = value;
    }

    [JsonProperty("offset")]
    public HoubiGlobalDirevativeOrderOffset Offset
    {
        get => offset;
        set => offset = value;
    }

    [JsonProperty("order_id_str")]
    public string OrderId
    {
        get => orderId;
        set => orderId = value;
    }

    [JsonProperty("client_order_id")]
    public string ClientOrderId
    {
        get => clientOrderId;
        set => clientOrderId = value;
    }

    [JsonProperty("trade_volume")]
    public double TradeVolume
    {
        get => tradeVolume;
        set => tradeVolume = value;
    }

    [JsonProperty("fee")]
    public double Fee
    {
        get => fee;
        set => fee = value;
    }

    [JsonProperty("fee_asset")]
    public string FeeAsset
    {
        get => feeAsset;
        set => feeAsset = value;
    }

    [JsonProperty("trade_avg_price")]
    public double? TradeAvgPrice
    {
        get => tradeAvgPrice;
        set => tradeAvgPrice = value;
    }

    [JsonProperty("status")]
    public HoubiGlobalDirevativeOrderStatus Status
    {
        get => status;
        set => status = value;
    }

    /// <summary>
    /// Non-nullable, so a message without canceled_at leaves this at 0 rather than null.
    /// </summary>
    [JsonProperty("canceled_at")]
    public long CancelledAt
    {
        get => canceledAt;
        set => canceledAt = value;
    }

    /// <summary>
    /// Only the exact value 1 counts as true; 0, 2 or any other byte reads as false.
    /// </summary>
    public bool IsTpSl => this.isTpSl == 1;

    [JsonProperty("trade")]
    public NativeDerivativeTrade[]? Trades
    {
        get => trades;
        set => trades = value;
    }

    /// <summary>
    /// created_at wins when present, and create_date is used only when created_at is null. If
    /// TimeHelper returns no value, GetValueOrDefault yields default(DateTime), so an order with
    /// neither timestamp reports DateTime.MinValue.
    /// </summary>
    public DateTime CreateTime =>
        TimeHelper.ToDateTime(this.createdAt ?? this.createDate).GetValueOrDefault();

    /// <summary>
    /// Unlike CreateTime, this keeps null when TimeHelper returns no value for update_time.
    /// </summary>
    public DateTime? UpdateTime => TimeHelper.ToDateTime(this.updateTime);
}
