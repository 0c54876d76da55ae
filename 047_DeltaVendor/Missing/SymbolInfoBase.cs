namespace DeltaVendor.API.Common;

/// <summary>The base of the exchange's product descriptions (ProductInfo).</summary>
internal abstract class SymbolInfoBase
{
}
