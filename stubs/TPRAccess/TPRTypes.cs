// Stand-in for the TAI-PAN RTD client library (TPRAccess): the enums and the small value types the vendor reads.
// Times are the RTD server's local wall-clock times (DateTimeKind.Unspecified), as the vendor expects.
namespace TPRAccess
{
    public enum TPRClientLanguages
    {
        English,
        German
    }

    public enum TPRSearchTypes
    {
        /// <summary>Matches the symbol number, the start of the symbol code or a part of the title.</summary>
        SearchTypeCodeOrTitle,
        /// <summary>Matches the ISIN exactly.</summary>
        SearchTypeISIN
    }

    public enum TPRQuoteTypes
    {
        TPRQuote_Trade,
        TPRQuote_Bid,
        TPRQuote_Ask
    }

    public enum TPRQuoteCorrectionTypes
    {
        Generic_Correction,
        TradeCancel,
        TradeCorrection,
        BestBidCorrection,
        BestAskCorrection
    }

    public enum TPRPushFeedMessageTypes
    {
        TPRPushFeedMessageTypeQuoteTick,
        TPRPushFeedMessageTypeMarketDepth,
        TPRPushFeedMessageTypeLookupResponse,
        TPRPushFeedMessageTypeQuoteCorrection,
        TPRPushFeedMessageTypeConnection,
        TPRPushFeedMessageTypeDayBarStart,
        TPRPushFeedMessageTypeCandleTick
    }

    public enum TPRPushFeedOnlineStatusTypes
    {
        Offline,
        Online,
        OnlineByTimeout
    }

    /// <summary>A security type of the search; <see cref="All"/> (id 0) matches every type.</summary>
    public sealed class TPRSecurityType
    {
        public static readonly TPRSecurityType All = new TPRSecurityType(0, "All");

        public int Id { get; }
        public string Name { get; }

        public TPRSecurityType(int id, string name)
        {
            Id = id;
            Name = name;
        }
    }

    /// <summary>One price (a trade, a bid or an ask) with its volume and time.</summary>
    public class TPRQuoteTick
    {
        public double Quote { get; set; } = double.NaN;
        public long Volume { get; set; }
        public DateTime Time { get; set; }
    }

    public class TPRCandle
    {
        public DateTime Time { get; set; }
        public double Open { get; set; }
        public double High { get; set; }
        public double Low { get; set; }
        public double Close { get; set; }
        public long Volume { get; set; }
    }

    public class TPRCandleList : List<TPRCandle>
    {
    }

    public class TPRMarketDepth
    {
        public List<TPRQuoteTick> Ask { get; set; } = new List<TPRQuoteTick>();
        public List<TPRQuoteTick> Bid { get; set; } = new List<TPRQuoteTick>();
    }

    /// <summary>An entry of the user's catalogues (exchanges, countries, branches, issuers, ...).</summary>
    public class TPRCatalogItem
    {
        public long Id { get; set; }
        public string Name { get; set; }
    }

    public class TPRUserInfo
    {
        public string Username { get; set; }
        public string EMail { get; set; }
        public string Mobile { get; set; }
        public bool UseEMail { get; set; }
        public bool UseSMS { get; set; }
        public Dictionary<int, TPRCatalogItem> Exchanges { get; set; } = new Dictionary<int, TPRCatalogItem>();
        public Dictionary<long, TPRCatalogItem> Branches { get; set; } = new Dictionary<long, TPRCatalogItem>();
        public Dictionary<int, TPRCatalogItem> Countries { get; set; } = new Dictionary<int, TPRCatalogItem>();
        public Dictionary<int, TPRCatalogItem> FondSegments { get; set; } = new Dictionary<int, TPRCatalogItem>();
        public Dictionary<int, TPRCatalogItem> AssetManagementCompanies { get; set; } = new Dictionary<int, TPRCatalogItem>();
        public Dictionary<string, TPRCatalogItem> Issuers { get; set; } = new Dictionary<string, TPRCatalogItem>();
    }

    public class TPROptionsMatrixElement
    {
        public long OptionsSequenceNo { get; set; }
        public decimal StrikePrice { get; set; }
        public DateTime TerminationDate { get; set; }
        public int CallSymbolNo { get; set; }
        public int PutSymbolNo { get; set; }
    }

    public class TPROptionsMatrixEntry
    {
        public DateTime TerminationDate { get; set; }
        public List<TPROptionsMatrixElement> Elements { get; set; } = new List<TPROptionsMatrixElement>();
    }

    public class TPROptionsMatrix
    {
        public int UnderlyingSymbolNo { get; set; }
        public List<TPROptionsMatrixEntry> Entries { get; set; } = new List<TPROptionsMatrixEntry>();
    }
}
