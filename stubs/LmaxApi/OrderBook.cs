// Stand-in for the LMAX .NET API (Com.Lmax.Api.OrderBook): instruments, their search, order book events and status.
namespace Com.Lmax.Api.OrderBook
{
    public class Instrument
    {
        public long Id { get; set; }
        public string Name { get; set; }
        public UnderlyingInfo Underlying { get; set; } = new();
        public CalendarInfo Calendar { get; set; } = new();
        public RiskInfo Risk { get; set; } = new();
        public OrderBookInfo OrderBook { get; set; } = new();
        public ContractInfo Contract { get; set; } = new();
        public CommercialInfo Commercial { get; set; } = new();
    }

    public class UnderlyingInfo
    {
        public string Symbol { get; set; }
        public string Isin { get; set; }
        public string AssetClass { get; set; }
    }

    public class CalendarInfo
    {
        public DateTime? StartTime { get; set; }
        public DateTime? ExpiryTime { get; set; }
        public TimeSpan Open { get; set; }
        public TimeSpan Close { get; set; }
        public string TimeZone { get; set; }
        public List<DayOfWeek> TradingDays { get; set; } = new();
    }

    public class RiskInfo
    {
        public decimal MarginRate { get; set; }
        public decimal MaximumPosition { get; set; }
    }

    public class OrderBookInfo
    {
        public string MarketOrderBookId { get; set; }
        public decimal PriceIncrement { get; set; }
        public decimal QuantityIncrement { get; set; }
        public decimal VolatilityBandPercentage { get; set; }
    }

    public class ContractInfo
    {
        public string Currency { get; set; }
        public decimal UnitPrice { get; set; }
        public string UnitOfMeasure { get; set; }
        public decimal ContractSize { get; set; }
    }

    public class CommercialInfo
    {
        public decimal MinimumCommission { get; set; }
        public decimal? AggressiveCommissionRate { get; set; }
        public decimal? PassiveCommissionRate { get; set; }
        public decimal? AggressiveCommissionPerContract { get; set; }
        public decimal? PassiveCommissionPerContract { get; set; }
        public string FundingBaseRate { get; set; }
        public int DailyInterestRateBasis { get; set; }
        public decimal? FundingPremiumPercentage { get; set; }
        public decimal? FundingReductionPercentage { get; set; }
        public decimal? LongSwapPoints { get; set; }
        public decimal? ShortSwapPoints { get; set; }
    }

    /// <summary>A search over the instruments: a query (All lists every one) and the id after which the page starts.</summary>
    public class SearchRequest
    {
        public const string All = "";

        public SearchRequest(string queryString, long offsetInstrumentId = 0)
        {
            QueryString = queryString;
            OffsetInstrumentId = offsetInstrumentId;
        }

        public string QueryString { get; }
        public long OffsetInstrumentId { get; }
    }

    public class PricePoint
    {
        public PricePoint(decimal quantity, decimal price)
        {
            Quantity = quantity;
            Price = price;
        }

        public decimal Quantity { get; }
        public decimal Price { get; }
    }

    public class OrderBookEvent
    {
        public OrderBookEvent(long instrumentId, bool hasValuationBidPrice, bool hasValuationAskPrice, decimal valuationBidPrice,
            decimal valuationAskPrice, List<PricePoint> bidPrices, List<PricePoint> askPrices, bool hasMarketClosePrice,
            decimal mktClosePrice, long mktClosePriceTimestamp, bool hasLastTradedPrice, decimal lastTradedPrice,
            bool hasDailyHighestTradedPrice, decimal dailyHighestTradedPrice, bool hasDailyLowestTradedPrice,
            decimal dailyLowestTradedPrice, long timestamp)
        {
            InstrumentId = instrumentId;
            HasValuationBidPrice = hasValuationBidPrice;
            HasValuationAskPrice = hasValuationAskPrice;
            ValuationBidPrice = valuationBidPrice;
            ValuationAskPrice = valuationAskPrice;
            BidPrices = bidPrices ?? new List<PricePoint>();
            AskPrices = askPrices ?? new List<PricePoint>();
            HasMarketClosePrice = hasMarketClosePrice;
            MktClosePrice = mktClosePrice;
            MktClosePriceTimestamp = mktClosePriceTimestamp;
            HasLastTradedPrice = hasLastTradedPrice;
            LastTradedPrice = lastTradedPrice;
            HasDailyHighestTradedPrice = hasDailyHighestTradedPrice;
            DailyHighestTradedPrice = dailyHighestTradedPrice;
            HasDailyLowestTradedPrice = hasDailyLowestTradedPrice;
            DailyLowestTradedPrice = dailyLowestTradedPrice;
            Timestamp = timestamp;
        }

        public long InstrumentId { get; }
        public bool HasValuationBidPrice { get; }
        public bool HasValuationAskPrice { get; }
        public decimal ValuationBidPrice { get; }
        public decimal ValuationAskPrice { get; }
        public List<PricePoint> BidPrices { get; }
        public List<PricePoint> AskPrices { get; }
        public bool HasMarketClosePrice { get; }
        public decimal MktClosePrice { get; }
        public long MktClosePriceTimestamp { get; }
        public bool HasLastTradedPrice { get; }
        public decimal LastTradedPrice { get; }
        public bool HasDailyHighestTradedPrice { get; }
        public decimal DailyHighestTradedPrice { get; }
        public bool HasDailyLowestTradedPrice { get; }
        public decimal DailyLowestTradedPrice { get; }
        /// <summary>Milliseconds since 1970-01-01 UTC.</summary>
        public long Timestamp { get; }
    }

    public enum OrderBookStatus { New, Opened, Suspended, Closed, Settled, Withdrawn }

    public class OrderBookStatusEvent
    {
        public long InstrumentId { get; set; }
        public OrderBookStatus Status { get; set; }
    }

    public class OrderBookSubscriptionRequest : Internal.SubscriptionRequest
    {
        public OrderBookSubscriptionRequest(long instrumentId) : base("orderBook", instrumentId) { }
    }

    public class OrderBookStatusSubscriptionRequest : Internal.SubscriptionRequest
    {
        public OrderBookStatusSubscriptionRequest(long instrumentId) : base("orderBookStatus", instrumentId) { }
    }
}
