/*
 * Contract for looking up a symbol's platform info, with cancellation.
 */
namespace DxFeedVendor.VendorModel
{
    using System.Threading;
    using TradingPlatform.BusinessLayer.Integration;

    internal interface IDxFeedSymbolInfo
    {
        MessageSymbolInfo GetSymbolInfo(string symbol, CancellationToken cancellationToken);
    }
}
