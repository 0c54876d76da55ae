// Stand-in for the R|API market and reference data types (com.prideren.rapi.*Info): what the engine hands to the data
// callbacks. Times are seconds since the Unix epoch (Ssboe) plus microseconds (Usecs); Context is what the request
// carried; RpCode is 0 on success, else an error code.
using System.Collections.Generic;

namespace com.prideren.rapi
{
    /// <summary>A value that may be absent: Use tells whether Value was sent.</summary>
    public struct DoubleData { public bool Use; public double Value; public DoubleData(double v) { Use = true; Value = v; } }
    public struct LongData { public bool Use; public long Value; public LongData(long v) { Use = true; Value = v; } }

    public enum Trilean { Unset, False, True }

    public abstract class MarketInfo
    {
        public string Exchange { get; set; }
        public string Symbol { get; set; }
        public int Ssboe { get; set; }
        public int Usecs { get; set; }
        public object Context { get; set; }
        public CallbackType CallbackType { get; set; }
    }

    public class PriceInfo : MarketInfo { public double Price { get; set; } }
    public class OpenPriceInfo : PriceInfo { }
    public class HighPriceInfo : PriceInfo { }
    public class LowPriceInfo : PriceInfo { }
    public class ClosePriceInfo : PriceInfo { }
    public class SettlementPriceInfo : PriceInfo { }

    public class BidInfo : PriceInfo { public int Size { get; set; } public int ImpliedSize { get; set; } public int NumOrders { get; set; } }
    public class AskInfo : BidInfo { }

    public class TradeInfo : PriceInfo { public long Size { get; set; } public string AggressorSide { get; set; } }
    public class TradeVolumeInfo : MarketInfo { public long TotalVolume { get; set; } }
    public class OpenInterestInfo : MarketInfo { public long Quantity { get; set; } public bool QuantityFlag { get; set; } }

    public class OrderBookInfo : MarketInfo
    {
        public int RpCode { get; set; }
        public List<BidInfo> Bids { get; set; } = new();
        public List<AskInfo> Asks { get; set; } = new();
    }

    /// <summary>One order of the book by order (market by order).</summary>
    public class DboInfo : PriceInfo
    {
        public string Side { get; set; }
        public int Size { get; set; }
        public string ExchOrdId { get; set; }
        public string Priority { get; set; }
        public DboUpdateType DboUpdateType { get; set; }
    }

    public class DboBookRebuildInfo : MarketInfo { public int RpCode { get; set; } }

    public class BarInfo : MarketInfo
    {
        public BarType Type { get; set; }
        public string SpecifiedDate { get; set; }
        public int StartSsboe { get; set; }
        public int StartUsecs { get; set; }
        public int EndSsboe { get; set; }
        public int EndUsecs { get; set; }
        public double OpenPrice { get; set; }
        public double HighPrice { get; set; }
        public double LowPrice { get; set; }
        public double ClosePrice { get; set; }
        public double SettlementPrice { get; set; }
        public long Volume { get; set; }
        public int NumTrades { get; set; }
        public long BuyerAsAggressorVolume { get; set; }
        public long SellerAsAggressorVolume { get; set; }
        public List<double> ProfilePrices { get; set; }
        public List<long> ProfileNoAggressorVolumes { get; set; } = new();
        public List<long> ProfileBuyerAsAggressorVolumes { get; set; } = new();
        public List<long> ProfileSellerAsAggressorVolumes { get; set; } = new();
        public List<int> ProfileNoAggressorNumTrades { get; set; } = new();
        public List<int> ProfileBuyerAsAggressorNumTrades { get; set; } = new();
        public List<int> ProfileSellerAsAggressorNumTrades { get; set; } = new();
    }

    public class BarReplayInfo : MarketInfo { public int RpCode { get; set; } }
    public class TradeReplayInfo : MarketInfo { public int RpCode { get; set; } }

    /// <summary>What replayBars asks for: a bar type and size, a window in seconds/microseconds or in dates.</summary>
    public class ReplayBarParams
    {
        public string Exchange { get; set; }
        public string Symbol { get; set; }
        public BarType Type { get; set; }
        public int SpecifiedTicks { get; set; }
        public int SpecifiedSeconds { get; set; }
        public int SpecifiedMinutes { get; set; }
        public int StartSsboe { get; set; }
        public int StartUsecs { get; set; }
        public int EndSsboe { get; set; }
        public int EndUsecs { get; set; }
        public string StartCcyymmdd { get; set; }
        public string EndCcyymmdd { get; set; }
        public bool Profile { get; set; }
        public object Context { get; set; }
    }

    public class SearchTerm
    {
        public SearchTerm(SearchField field, SearchOperator op, string term, bool caseSensitive)
        {
            Field = field; Operator = op; Term = term; CaseSensitive = caseSensitive;
        }
        public SearchField Field { get; }
        public SearchOperator Operator { get; }
        public string Term { get; }
        public bool CaseSensitive { get; }
    }

    public class ExchangeListInfo { public object Context { get; set; } public List<string> Exchanges { get; set; } = new(); }
    public class InstrumentSearchInfo { public object Context { get; set; } public List<RefDataInfo> Instruments { get; set; } = new(); }
    public class OptionListInfo { public object Context { get; set; } }
    public class InstrumentByUnderlyingInfo
    {
        public object Context { get; set; }
        public int RpCode { get; set; }
        public List<string> Expirations { get; set; } = new();
        public List<RefDataInfo> Instruments { get; set; } = new();
    }
    public class BinaryContractListInfo { public object Context { get; set; } public int RpCode { get; set; } public List<string> Products { get; set; } = new(); }

    /// <summary>One band of a price-increment table: the tick size used where the price compares as given.</summary>
    public class PriceIncrRow
    {
        public CmpOperator FirstOperator { get; set; }
        public double FirstPrice { get; set; }
        public CmpOperator LastOperator { get; set; }
        public double LastPrice { get; set; }
        public double PriceIncr { get; set; }
    }
    public class PriceIncrInfo : MarketInfo { public int RpCode { get; set; } public List<PriceIncrRow> Rows { get; set; } = new(); }
}
