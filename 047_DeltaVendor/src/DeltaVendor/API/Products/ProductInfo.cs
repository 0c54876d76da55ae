/*
 * Describes one tradable product read from the vendor's JSON and answers the symbol questions the
 * rest of the program asks through SymbolInfoBase and IVendorSymbol. Notional type, contract type,
 * state and trading status are kept as the strings that were sent and turned into enums through
 * EnumConverter on each read. SymbolType is derived from ContractType and in turn decides
 * HasMarkData, so a change in RawContractType flows through contract type, then symbol type, then
 * the data flags. Asset ids come from SpotIndex, while the asset objects come from the three asset
 * properties.
 */
using System;
using System.Collections.Generic;
using DeltaVendor.API.Models;
using DeltaVendor.API.Common;
using DeltaVendor.API.Entities;
using System.Text.Json.Serialization;

namespace DeltaVendor.API.Products
{
 internal class ProductInfo : SymbolInfoBase, IVendorSymbol
 {
 private DeltaIdentifier id;
 [JsonPropertyName("id")]
 public DeltaIdentifier Id { get => id ; set => id = value; }
 private string? symbolName;
 [JsonPropertyName("symbol")]
 public string? SymbolName { get => symbolName ; set => symbolName = value; }
 private string? description;
 [JsonPropertyName("description")]
 public string? Description { get => description ; set => description = value; }
 private bool isQuanto;
 [JsonPropertyName("is_quanto")]
 public bool IsQuantro { get => isQuanto ; set => isQuanto = value; }
 /// <summary>
 /// NotionalType re-derives the enum from this string on every read, and the contract type, state
 /// and trading status members below work the same way.
 /// </summary>
 [JsonPropertyName("notional_type")]
 public string? RawNotionalType;
 public DeltaNotionalType NotionalType => EnumConverter.ToNotionalType(RawNotionalType);
 private double? tickSize;
 [JsonPropertyName("tick_size")]
 public double? TickSize { get => tickSize ; set => tickSize = value; }
 private double? strikePrice;
 [JsonPropertyName("strike_price")]
 public double? StrikePrice { get => strikePrice ; set => strikePrice = value; }
 private double? impactSize;
 [JsonPropertyName("impact_size")]
 public double? ImpactSize { get => impactSize ; set => impactSize = value; }
 private double? takerCommissionRate;
 [JsonPropertyName("taker_commission_rate")]
 public double? TakerCommisionRate { get => takerCommissionRate ; set => takerCommissionRate = value; }
 private double? makerCommissionRate;
 [JsonPropertyName("maker_commission_rate")]
 public double? MakerCommisionRate { get => makerCommissionRate ; set => makerCommissionRate = value; }
 [JsonPropertyName("contract_type")]
 public string? RawContractType;
 public DeltaContractType ContractType => EnumConverter.ToContractType(RawContractType);
 private double? defaultLeverage;
 [JsonPropertyName("default_leverage")]
 public double? DefaultLeverage { get => defaultLeverage ; set => defaultLeverage = value; }
 private double? maxLeverageNotional;
 [JsonPropertyName("max_leverage_notional")]
 public double? MaxLeverageNotional { get => maxLeverageNotional ; set => maxLeverageNotional = value; }
 [JsonPropertyName("state")]
 public string? RawState;
 public DeltaProductState State => EnumConverter.ToProductState(RawState);
 [JsonPropertyName("trading_status")]
 public string? RawTradingStatus;
 public DeltaTradingStatus TradingStatus => EnumConverter.ToTradingStatus(RawTradingStatus);
 private string? contractUnitCurrency;
 [JsonPropertyName("contract_unit_currency")]
 public string? ContractUnitCurrency { get => contractUnitCurrency ; set => contractUnitCurrency = value; }
 private double? contractValue;
 [JsonPropertyName("contract_value")]
 public double? ContractValue { get => contractValue ; set => contractValue = value; }
 private double? positionSizeLimit;
 [JsonPropertyName("position_size_limit")]
 public double? PositionSizeLimit { get => positionSizeLimit ; set => positionSizeLimit = value; }
 private string? disruptionReason;
 [JsonPropertyName("disruption_reason")]
 public string? DisruptionReason { get => disruptionReason ; set => disruptionReason = value; }
 /// <summary>
 /// Unlike the DateTime members of UserProfile, these are nullable, so a product with no launch or
 /// settlement time reads as null.
 /// </summary>
 private DateTime? launchTime;
 [JsonPropertyName("launch_time")]
 public DateTime? LaunchTime { get => launchTime ; set => launchTime = value; }
 private DateTime? settlementTime;
 [JsonPropertyName("settlement_time")]
 public DateTime? SettlementTime { get => settlementTime ; set => settlementTime = value; }
 private DeltaIndex? spotIndex;
 [JsonPropertyName("spot_index")]
 public DeltaIndex? SpotIndex { get => spotIndex ; set => spotIndex = value; }
 private DeltaAsset? underlyingAsset;
 [JsonPropertyName("underlying_asset")]
 public DeltaAsset? UnderlyingAsset { get => underlyingAsset ; set => underlyingAsset = value; }
 private DeltaAsset? quotingAsset;
 [JsonPropertyName("quoting_asset")]
 public DeltaAsset? QuotingAsset { get => quotingAsset ; set => quotingAsset = value; }
 private DeltaAsset? settlingAsset;
 [JsonPropertyName("settling_asset")]
 public DeltaAsset? SettlingAsset { get => settlingAsset ; set => settlingAsset = value; }
 /// <summary>
 /// Yields the quoting, underlying and then settling asset, skipping any that are null. It runs
 /// again on each enumeration and does not remove duplicates, so an asset that fills two roles
 /// appears twice. Example: with only QuotingAsset and SettlingAsset set, it gives two items in
 /// that order.
 /// </summary>
 public IEnumerable<DeltaAsset> AvailableAssets
 {
 get
 {
 if (QuotingAsset is not null)
 yield return QuotingAsset;
 if (UnderlyingAsset is not null)
 yield return UnderlyingAsset;
 if (SettlingAsset is not null)
 yield return SettlingAsset;
 }
 }
 /// <summary>
 /// Stays null when product_specs is absent from the payload, so check it before reading its
 /// limits.
 /// </summary>
 private ProductSpecs specs;
 [JsonPropertyName("product_specs")]
 public ProductSpecs Specs { get => specs ; set => specs = value; }
 /// <summary>
 /// True only for PutOptions and TurboPutOptions. MoveOptions and OptionsCombos count as Options in
 /// SymbolType but are not puts here.
 /// </summary>
 public bool IsPutOption => ContractType is DeltaContractType.PutOptions or DeltaContractType.TurboPutOptions;
 /// <summary>
 /// These two carry no JsonPropertyName, so they are not bound to any of the snake_case keys above
 /// and are left for other code to set.
 /// </summary>
 private string? optionSerieId;
 public string? OptionSerieId { get => optionSerieId ; set => optionSerieId = value; }
 private string? formattedName;
 public string? FormattedName { get => formattedName ; set => formattedName = value; }
 /// <summary>
 /// Both ids are read from SpotIndex, not from QuotingAsset or UnderlyingAsset; when there is no
 /// spot index they return default(DeltaIdentifier).
 /// </summary>
 public DeltaIdentifier QuoteAssetId => SpotIndex?.QuoteAssetId ?? default;
 public DeltaIdentifier UnderlyingAssetId => SpotIndex?.UnderlyingAssetId ?? default;
 /// <summary>
 /// Maps contract types onto four symbol kinds: perpetual futures become Swap, futures and spreads
 /// become Futures, the six option variants become Options, and spot becomes Spot. Any other value
 /// becomes Unknown. Example: Spreads gives Futures, so its HasMarkData is true.
 /// </summary>
 public DeltaSymbolType SymbolType =>
 ContractType switch
 {
 DeltaContractType.PerpetualFutures => DeltaSymbolType.Swap,
 DeltaContractType.Futures or DeltaContractType.Spreads => DeltaSymbolType.Futures,
 DeltaContractType.CallOptions or DeltaContractType.PutOptions or DeltaContractType.MoveOptions or DeltaContractType.TurboCallOptions or DeltaContractType.OptionsCombos or DeltaContractType.TurboPutOptions => DeltaSymbolType.Options,
 DeltaContractType.Spot => DeltaSymbolType.Spot,
 _ => DeltaSymbolType.Unknown
 };
 /// <summary>
 /// False only for Spot, so Unknown products still report mark data; quotes and order book data are
 /// reported for every product.
 /// </summary>
 public bool HasMarkData => SymbolType != DeltaSymbolType.Spot;
 public bool HasQuotesData => true;
 public bool HasOrderBookData => true;
 }
}
