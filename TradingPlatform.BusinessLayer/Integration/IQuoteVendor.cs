namespace TradingPlatform.BusinessLayer.Integration;

/// <summary>The part of a vendor that streams quotes (a sub-vendor of a <see cref="MultiVendor"/>).</summary>
public interface IQuoteVendor
{
    void SubscribeSymbol(SubscribeQuotesParameters parameters);

    void UnSubscribeSymbol(SubscribeQuotesParameters parameters);
}
