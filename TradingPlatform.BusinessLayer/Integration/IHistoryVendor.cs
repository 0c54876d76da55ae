namespace TradingPlatform.BusinessLayer.Integration;

/// <summary>The part of a vendor that loads history (a sub-vendor of a <see cref="MultiVendor"/>).</summary>
public interface IHistoryVendor
{
    HistoryMetadata GetHistoryMetadata(CancellationToken cancelationToken);

    IList<IHistoryItem> LoadHistory(HistoryRequestParameters requestParameters);
}
