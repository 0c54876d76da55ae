namespace TradingPlatform.BusinessLayer.Integration;

/// <summary>A vendor seen by a multi-vendor connection: the key its sub-vendor is known by.</summary>
public interface IVendor
{
    string Key { get; set; }
}
