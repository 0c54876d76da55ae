/*
 * Deserialized spot symbol description mapped onto the shared symbol base: the exchange symbol
 * code serves as both Symbol and SymbolId, the display name becomes Name, and the kind is fixed to
 * spot. Size, increment and price limit fields are nullable, so absent values stay null.
 */
using KuCoinVendor.Common;
using Newtonsoft.Json;

namespace KuCoinVendor.Spot;

internal class SpotSymbol : SymbolInfoBase, ITradableSymbol
{
    [JsonProperty("symbol")]
    public string Symbol { get; set; }

    [JsonProperty("name")]
    public string SymbolName { get; set; }

    [JsonProperty("baseCurrency")]
    public string BaseCurrency { get; set; }

    [JsonProperty("quoteCurrency")]
    public string QuoteCurrency { get; set; }

    [JsonProperty("feeCurrency")]
    public string FeeCurrency { get; set; }

    [JsonProperty("market")]
    public string Market { get; set; }

    [JsonProperty("baseMinSize")]
    public double? BaseMinSize { get; set; }

    [JsonProperty("quoteMinSize")]
    public double? QuoteMinSize { get; set; }

    [JsonProperty("baseMaxSize")]
    public double? BaseMaxSize { get; set; }

    [JsonProperty("quoteMaxSize")]
    public double? QuoteMaxSize { get; set; }

    [JsonProperty("baseIncrement")]
    public double? BaseIncrement { get; set; }

    [JsonProperty("quoteIncrement")]
    public double? QuoteIncrement { get; set; }

    [JsonProperty("priceIncrement")]
    public double? PriceIncrement { get; set; }

    [JsonProperty("priceLimitRate")]
    public double? PriceLimitRate { get; set; }

    /// <summary>
    /// These bools default to false when the field is absent from the response.
    /// </summary>
    [JsonProperty("isMarginEnabled")]
    public bool IsMarginEnabled { get; set; }

    [JsonProperty("enableTrading")]
    public bool EnableTrading { get; set; }

    /// <summary>
    /// The overrides from here down return constants regardless of the JSON: spot kind, not inverse
    /// and no contract multiplier.
    /// </summary>
    internal override SymbolKind SymbolType => SymbolKind.Spot;

    internal override string SymbolId => Symbol;

    internal override string Name => SymbolName;

    public override bool IsInverse => false;

    public override double? ContractMultiplier => null;
}
