namespace BinanceVendor.Infrastructure;

using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Utils;

/// <summary>
/// Base of the Binance sub-vendors a <see cref="global::BinanceVendor.BinanceVendor"/> registers: it tells whether the
/// sub-vendor lost its connection, and holds the repeater the connection shares between its sub-vendors.
/// </summary>
internal abstract class BinanceVendorBase : Vendor
{
    public bool Disconnected { get; protected set; }

    public ActionRepeater ActionRepeater { get; set; }
}
