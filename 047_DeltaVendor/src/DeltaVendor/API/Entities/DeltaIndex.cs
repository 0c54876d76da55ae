/*
 * Describes one index symbol as mapped from JSON, with its config, constituent exchanges,
 * identifiers and tick size, and exposes it through the vendor symbol interface. Most members are
 * plain property wrappers over private fields. The interface members SymbolType, HasMarkData,
 * HasQuotesData and HasOrderBookData return fixed values, so every index reports itself as an
 * Index with no mark, quote or order-book data. The product type is not stored; it is parsed from
 * the raw index type text each time it is read.
 */
using System.Text.Json.Serialization;
using DeltaVendor.API.Models;
using DeltaVendor.Common;

namespace DeltaVendor.API.Entities;

internal class DeltaIndex : Common.IVendorSymbol
{
    private IndexConfig _config;
    [JsonPropertyName("config")]
    public IndexConfig Config { get => _config; set => _config = value; }

    private ConstituentExchange[] _exchanges;
    [JsonPropertyName("constituent_exchanges")]
    public ConstituentExchange[] Exchanges { get => _exchanges; set => _exchanges = value; }

    private string _description;
    [JsonPropertyName("description")]
    public string Description { get => _description; set => _description = value; }

    private DeltaIdentifier _id;
    [JsonPropertyName("id")]
    public DeltaIdentifier Id { get => _id; set => _id = value; }

    private bool _isComposite;
    [JsonPropertyName("is_composite")]
    public bool IsComposite { get => _isComposite; set => _isComposite = value; }

    [JsonPropertyName("index_type")]
    public string IndexTypeName;
    /// <summary>
    /// ProductTypeConverter parses this again on every read, so a change to IndexTypeName shows up
    /// here at once. What a null or unrecognised name yields is decided by the parser.
    /// </summary>
    public ProductType Type => ProductTypeConverter.Parse(IndexTypeName);

    private string _symbolName;
    [JsonPropertyName("symbol")]
    public string SymbolName { get => _symbolName; set => _symbolName = value; }

    /// <summary>
    /// Nullable so that a missing or null tick_size stays null instead of becoming 0.
    /// </summary>
    private double? _tickSize;
    [JsonPropertyName("tick_size")]
    public double? TickSize { get => _tickSize; set => _tickSize = value; }

    private DeltaIdentifier _quoteAssetId;
    [JsonPropertyName("quoting_asset_id")]
    public DeltaIdentifier QuoteAssetId { get => _quoteAssetId; set => _quoteAssetId = value; }

    private DeltaIdentifier _underlyingAssetId;
    [JsonPropertyName("underlying_asset_id")]
    public DeltaIdentifier UnderlyingAssetId { get => _underlyingAssetId; set => _underlyingAssetId = value; }

    /// <summary>
    /// Neither this nor FormattedName carries a JSON name attribute, unlike the members above them.
    /// </summary>
    private bool _hasAvailableOptions;
    public bool HasAvailableOptions { get => _hasAvailableOptions; set => _hasAvailableOptions = value; }

    private string _formattedName;
    public string FormattedName { get => _formattedName; set => _formattedName = value; }

    public SymbolKind SymbolType => SymbolKind.Index;

    public bool HasMarkData => false;

    public bool HasQuotesData => false;

    public bool HasOrderBookData => false;

    internal class IndexConfig
    {
        private string _quotingAsset;
        [JsonPropertyName("quoting_asset")]
        public string QuotingAsset { get => _quotingAsset; set => _quotingAsset = value; }

        private string _underlyingAsset;
        [JsonPropertyName("underlying_asset")]
        public string UnderlyingAsset { get => _underlyingAsset; set => _underlyingAsset = value; }
    }

    internal class ConstituentExchange
    {
        private string _exchange;
        [JsonPropertyName("exchange")]
        public string Exchange { get => _exchange; set => _exchange = value; }
    }
}
