using System.Linq;
using System.Runtime.Serialization;

namespace BinanceAPI.Models.Trading;

/// <summary>
/// Account reply of every market: spot (/api/v3/account, "balances"), cross margin
/// (/sapi/v1/margin/account, "userAssets"), futures (/fapi/v2/account, /dapi/v1/account, "assets")
/// and portfolio margin (/papi/v1/account, whose balances come from a separate call). Fields a
/// market does not send stay at their defaults.
/// </summary>
[DataContract]
public class BinanceAccountInformation
{
    private readonly object balancesLocker = new();

    [DataMember(Name = "balances")]
    public BinanceAccountBalance[] Balances { get; set; }

    [DataMember(Name = "userAssets")]
    private BinanceAccountBalance[] UserAssets { set => Balances = value; }

    [DataMember(Name = "assets")]
    private BinanceAccountBalance[] Assets { set => Balances = value; }

    [DataMember(Name = "canTrade")]
    public bool CanTrade { get; set; }

    [DataMember(Name = "updateTime")]
    public long UpdateTime { get; set; }

    // futures
    [DataMember(Name = "totalMarginBalance")]
    public double TotalEquity { get; set; }

    [DataMember(Name = "totalUnrealizedProfit")]
    public double TotalUnrealizedProfit { get; set; }

    [DataMember(Name = "totalMaintMargin")]
    public double TotalMaintMargin { get; set; }

    [DataMember(Name = "totalInitialMargin")]
    public double TotalInitialMargin { get; set; }

    [DataMember(Name = "totalWalletBalance")]
    public double TotalWalletBalance { get; set; }

    [DataMember(Name = "availableBalance")]
    public double TotalFuturesAvailableBalance { get; set; }

    /// <summary>Futures: whether the account margins all positions with all its assets (multi-assets mode).</summary>
    [DataMember(Name = "multiAssetsMargin")]
    public bool IsMultiAssetsModeEnabled { get; set; }

    /// <summary>
    /// Maintenance margin as a percent of the margin balance; NaN while the margin balance is 0.
    /// </summary>
    public double MarginRatio => TotalEquity == 0 ? double.NaN : TotalMaintMargin / TotalEquity * 100;

    // cross margin
    [DataMember(Name = "marginLevel")]
    public decimal MarginLevel { get; set; }

    [DataMember(Name = "totalAssetOfBtc")]
    public decimal TotalAssetOfBtc { get; set; }

    [DataMember(Name = "totalLiabilityOfBtc")]
    public decimal TotalLiabilityOfBtc { get; set; }

    [DataMember(Name = "totalNetAssetOfBtc")]
    public decimal TotalNetAssetOfBtc { get; set; }

    // portfolio margin
    [DataMember(Name = "uniMMR")]
    public decimal? UniMmr { get; set; }

    [DataMember(Name = "accountEquity")]
    public decimal? AccountEquity { get; set; }

    [DataMember(Name = "actualEquity")]
    public decimal? ActualEquity { get; set; }

    [DataMember(Name = "accountInitialMargin")]
    public decimal? AccountInitialMargin { get; set; }

    [DataMember(Name = "accountMaintMargin")]
    public decimal? AccountMaintenanceMargin { get; set; }

    [DataMember(Name = "accountStatus")]
    public string AccountStatus { get; set; }

    [DataMember(Name = "virtualMaxWithdrawAmount")]
    public decimal? VirtualMaxWithdrawAmount { get; set; }

    [DataMember(Name = "totalAvailableBalance")]
    public decimal? TotalAvailableBalance { get; set; }

    [DataMember(Name = "totalMarginOpenLoss")]
    public decimal? TotalMarginOpenLoss { get; set; }

    /// <summary>
    /// Finds the balance of an asset by its name (exact match).
    /// </summary>
    public bool TryGetBalance(string asset, out BinanceAccountBalance balance)
    {
        lock (balancesLocker)
            balance = Balances?.FirstOrDefault(b => b != null && b.Asset == asset);
        return balance != null;
    }

    /// <summary>
    /// Merges a stream balance into the known balance of its asset, or adds it when the asset is new.
    /// </summary>
    public void UpdateBalance(BinanceAccountBalance balance)
    {
        if (balance?.Asset == null)
            return;

        lock (balancesLocker)
        {
            var existing = Balances?.FirstOrDefault(b => b != null && b.Asset == balance.Asset);
            if (existing != null)
                existing.Update(balance);
            else
                Balances = (Balances ?? []).Append(balance).ToArray();
        }
    }

    public void UpdateBalances(BinanceAccountBalance[] balances)
    {
        if (balances == null)
            return;

        foreach (var balance in balances)
            UpdateBalance(balance);
    }

    public override string ToString() => $"{Balances?.Length} balances";
}
