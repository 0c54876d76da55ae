namespace TaiPanVendor.RTD;

/// <summary>The RTD service types the vendor lists symbols of: the security types (TaiPanSymbolType) of the server.</summary>
internal static class TaiPanConstants
{
	public const int ServiceTypeIndices = (int)TaiPanSymbolType.Indices;
	public const int ServiceTypeQuote = (int)TaiPanSymbolType.Stocks;
}
