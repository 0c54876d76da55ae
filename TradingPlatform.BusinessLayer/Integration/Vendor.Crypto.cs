namespace TradingPlatform.BusinessLayer.Integration;

public abstract partial class Vendor
{
    /// <summary>The per-asset balances of the vendor's crypto accounts.</summary>
    public virtual IList<MessageCryptoAssetBalances> GetCryptoAssetBalances(CancellationToken token) => new List<MessageCryptoAssetBalances>();

    /// <summary>What an order would take of the account's margin (null where the vendor does not say).</summary>
    public virtual MarginInfo GetMarginInfo(OrderRequestParameters orderRequestParameters) => null;

    public virtual TradesHistoryMetadata GetTradesMetadata() => new();

    public virtual IList<MessageReportType> GetReportsMetaData(CancellationToken token) => new List<MessageReportType>();

    public virtual Report GenerateReport(ReportRequestParameters reportRequestParameters) => null;
}
