namespace DeltaVendor.API.Common;

/// <summary>A symbol the vendor caches and streams (products and indexes); its members are those of 냶.IDeltaSymbol.</summary>
internal interface IVendorSymbol : 냶.IDeltaSymbol
{
}
