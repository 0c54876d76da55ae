// Stand-in for the R|API account types (com.prideren.rapi.AccountInfo and its risk, profit/loss, route and user
// profile answers).
using System.Collections.Generic;

namespace com.prideren.rapi
{
    public class AccountInfo
    {
        public string FcmId { get; set; }
        public string IbId { get; set; }
        public string AccountId { get; set; }
        public string AccountName { get; set; }
        public RmsInfo RmsInfo { get; set; } = new();
        public AutoLiquidateInfo AutoLiquidateInfo { get; set; } = new();
    }

    /// <summary>The risk settings of an account.</summary>
    public class RmsInfo
    {
        public string Currency { get; set; }
        public string Status { get; set; }
        public string Algorithm { get; set; }
        public double MinAccountBalance { get; set; }
        public double MinMarginBalance { get; set; }
        public double LossLimit { get; set; }
        public long BuyLimit { get; set; }
        public long SellLimit { get; set; }
        public long MaxOrderQty { get; set; }
        public string AutoLiquidate { get; set; }
        public string AutoLiquidateCriteria { get; set; }
        public double AutoLiquidateMaxMinAccountBalance { get; set; }
        public double AutoLiquidateThreshold { get; set; }
        public string DisableOnAutoLiquidate { get; set; }
        public double DefaultCommission { get; set; } = double.NaN;
    }

    public class AutoLiquidateInfo
    {
        public AccountInfo Account { get; set; }
        public DoubleData AutoLiquidateThresholdCurrentValue { get; set; }
    }

    public class AccountListInfo { public object Context { get; set; } public List<AccountInfo> Accounts { get; set; } = new(); }
    public class AccountUpdateInfo { public AccountInfo Account { get; set; } public string Action { get; set; } }

    /// <summary>Profit/loss and position of an account (no symbol) or of one symbol in it.</summary>
    public class PnlInfo
    {
        public AccountInfo Account { get; set; }
        public string Exchange { get; set; }
        public string Symbol { get; set; }
        public int Ssboe { get; set; }
        public int Usecs { get; set; }
        public LongData Position { get; set; }
        public DoubleData AvgOpenFillPrice { get; set; }
        public DoubleData OpenPnl { get; set; }
        public DoubleData ClosedPnl { get; set; }
        public DoubleData AccountBalance { get; set; }
        public DoubleData AvailableBuyingPower { get; set; }
        public DoubleData UsedBuyingPower { get; set; }
        public DoubleData ReservedBuyingPower { get; set; }
        public DoubleData CashOnHand { get; set; }
        public DoubleData MarginBalance { get; set; }
        public DoubleData ReservedMargin { get; set; }
    }

    public class PnlReplayInfo { public object Context { get; set; } public AccountInfo Account { get; set; } public List<PnlInfo> PnlInfoList { get; set; } = new(); }

    /// <summary>The risk settings of one product in an account.</summary>
    public class ProductRmsInfo
    {
        public string ProductCode { get; set; }
        public long BuyLimit { get; set; }
        public bool BuyLimitFlag { get; set; }
        public long SellLimit { get; set; }
        public bool SellLimitFlag { get; set; }
        public long MaxOrderQty { get; set; }
        public bool MaxOrderQtyFlag { get; set; }
        public double LossLimit { get; set; }
        public double CommissionFillRate { get; set; } = double.NaN;
        public double BuyLongMarginRate { get; set; }
        public double SellShortMarginRate { get; set; }
    }

    public class ProductRmsListInfo { public object Context { get; set; } public AccountInfo Account { get; set; } public List<ProductRmsInfo> Products { get; set; } = new(); }

    /// <summary>A route orders of an FCM take to an exchange.</summary>
    public class TradeRouteInfo { public string FcmId { get; set; } public string IbId { get; set; } public string Exchange { get; set; } public string TradeRoute { get; set; } public string Status { get; set; } }
    public class TradeRouteListInfo { public object Context { get; set; } public List<TradeRouteInfo> TradeRoutes { get; set; } = new(); }

    public class UserProfileInfo
    {
        public object Context { get; set; }
        public string User { get; set; }
        public string UserType { get; set; }
        public string FirstName { get; set; }
        public string LastName { get; set; }
        public string Email { get; set; }
        public string Address1 { get; set; }
        public string Address2 { get; set; }
        public string City { get; set; }
        public string StateProvinceRegion { get; set; }
        public string PostalCode { get; set; }
        public string Country { get; set; }
        public string WorkPhone { get; set; }
        public string ResidencePhone { get; set; }
        public string MobilePhone { get; set; }
        public string FaxPhone { get; set; }
        public int CurrentMarketDataSessionCount { get; set; }
        public int MaxMarketDataSessionCount { get; set; }
        public int PeakMarketDataSessionCount { get; set; }
        public int CurrentOrdersSessionCount { get; set; }
        public int MaxOrdersSessionCount { get; set; }
        public int PeakOrdersSessionCount { get; set; }
        public int CurrentHistorySessionCount { get; set; }
        public int MaxHistorySessionCount { get; set; }
        public int PeakHistorySessionCount { get; set; }
        public int CurrentPnlSessionCount { get; set; }
        public int MaxPnlSessionCount { get; set; }
        public int PeakPnlSessionCount { get; set; }
        public int CurrentRepositorySessionCount { get; set; }
        public int MaxRepositorySessionCount { get; set; }
        public int PeakRepositorySessionCount { get; set; }
    }
}
