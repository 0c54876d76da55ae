namespace TradingPlatform.BusinessLayer;

/// <summary>A pair of assets: the product and the currency it is quoted in (equal when both are equal).</summary>
public readonly record struct CrossCurrencyPair(string ProductAssetId, string QuotingAssetId);
