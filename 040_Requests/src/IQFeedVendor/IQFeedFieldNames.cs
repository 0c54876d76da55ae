/*
 * Defines the vocabulary for reading a quote feed, with no methods or parsing logic of its own.
 * String constants give field names exactly as the feed labels them, and security type codes
 * exactly as the feed spells them. Enums give typed counterparts for message kinds and security
 * categories. A flags enum records which parts of a quote changed in one update.
 */
using System;

namespace IQFeedVendor {
	/// <summary>
	/// Each member is a distinct power of two, so members combine with bitwise OR into one value.
	/// For example, Trade | Ask gives 5. A part is tested with (value &amp; QuoteChangeFlags.Bid)
	/// != 0, and None (0) means no part changed.
	/// </summary>
	[Flags]
	internal enum QuoteChangeFlags {
		None = 0,
		Trade = 1,
		Bid = 2,
		Ask = 4,
		/// <summary>
		/// Any new member must take the next free bit, 16, so it does not overlap an existing flag.
		/// </summary>
		Summary = 8
	}

	/// <summary>
	/// Each value is the literal label text, including spaces, capitalization and punctuation.
	/// Changing a value changes the exact text that any lookup keyed on these constants must match.
	/// </summary>
	internal static class IQFeedFieldNames {
		/// <summary>
		/// The label starts with a digit, which a C# identifier cannot, so the identifier spells
		/// the number out.
		/// </summary>
		public const string SevenDayYield = "7 Day Yield";
		public const string Ask = "Ask";
		public const string AskChange = "Ask Change";
		public const string AskMarketCenter = "Ask Market Center";
		public const string AskSize = "Ask Size";
		public const string AskTime = "Ask Time";
		public const string AvailableRegions = "Available Regions";
		public const string AverageMaturity = "Average Maturity";
		public const string Bid = "Bid";
		public const string BidChange = "Bid Change";
		public const string BidMarketCenter = "Bid Market Center";
		public const string BidSize = "Bid Size";
		public const string BidTime = "Bid Time";
		public const string Change = "Change";
		public const string ChangeFromOpen = "Change From Open";
		public const string Close = "Close";
		public const string CloseRange1 = "Close Range 1";
		public const string CloseRange2 = "Close Range 2";
		public const string DaysToExpiration = "Days to Expiration";
		public const string DecimalPrecision = "Decimal Precision";
		public const string Delay = "Delay";
		public const string ExchangeId = "Exchange ID";
		public const string ExtendedTrade = "Extended Trade";
		public const string ExtendedTradeDate = "Extended Trade Date";
		public const string ExtendedTradeMarketCenter = "Extended Trade Market Center";
		public const string ExtendedTradeSize = "Extended Trade Size";
		public const string ExtendedTradeTime = "Extended Trade Time";
		public const string ExtendedTradingChange = "Extended Trading Change";
		public const string ExtendedTradingDifference = "Extended Trading Difference";
		public const string FinancialStatusIndicator = "Financial Status Indicator";
		public const string FractionDisplayCode = "Fraction Display Code";
		public const string High = "High";
		public const string Last = "Last";
		public const string LastDate = "Last Date";
		public const string LastMarketCenter = "Last Market Center";
		public const string LastSize = "Last Size";
		public const string LastTime = "Last Time";
		public const string Low = "Low";
		public const string MarketCapitalization = "Market Capitalization";
		public const string MarketOpen = "Market Open";
		public const string MessageContents = "Message Contents";
		public const string MostRecentTrade = "Most Recent Trade";
		public const string MostRecentTradeAggressor = "Most Recent Trade Aggressor";
		public const string MostRecentTradeConditions = "Most Recent Trade Conditions";
		public const string MostRecentTradeDate = "Most Recent Trade Date";
		public const string MostRecentTradeMarketCenter = "Most Recent Trade Market Center";
		public const string MostRecentTradeSize = "Most Recent Trade Size";
		public const string MostRecentTradeTime = "Most Recent Trade Time";
		public const string NetAssetValue = "Net Asset Value";
		public const string NumberOfTradesToday = "Number of Trades Today";
		public const string Open = "Open";
		public const string OpenInterest = "Open Interest";
		public const string OpenRange1 = "Open Range 1";
		public const string OpenRange2 = "Open Range 2";
		public const string PercentChange = "Percent Change";
		public const string PercentOffAverageVolume = "Percent Off Average Volume";
		public const string PreviousDayVolume = "Previous Day Volume";
		/// <summary>
		/// The hyphen is part of the label, so a match needs "Price-Earnings Ratio" exactly.
		/// </summary>
		public const string PriceEarningsRatio = "Price-Earnings Ratio";
		public const string Range = "Range";
		public const string RestrictedCode = "Restricted Code";
		public const string Settle = "Settle";
		public const string SettlementDate = "Settlement Date";
		public const string Spread = "Spread";
		public const string Symbol = "Symbol";
		public const string Tick = "Tick";
		/// <summary>
		/// Unlike "Exchange ID", this label has no space, and the identifier follows the label's
		/// casing.
		/// </summary>
		public const string TickId = "TickID";
		public const string TotalVolume = "Total Volume";
		public const string Type = "Type";
		public const string Volatility = "Volatility";
		public const string Vwap = "VWAP";
	}

	/// <summary>
	/// Unknown is 0, so a field or default(IQFeedMessageType) that is never assigned reads as
	/// Unknown, not System.
	/// </summary>
	internal enum IQFeedMessageType {
		Unknown = 0,
		System = 1,
		Error = 2,
		Timestamp = 3,
		Fundamental = 4,
		Summary = 5,
		Update = 6,
		Regional = 7
	}

	/// <summary>
	/// Unknown is 0, so an unassigned value defaults to it. The other thirteen members share their
	/// names with the first thirteen constants in SecurityTypeCodes.
	/// </summary>
	internal enum SecurityType {
		Unknown = 0,
		Equity = 1,
		Spot = 2,
		EquityDepth = 3,
		Future = 4,
		SingleStockFuture = 5,
		FutureDepth = 6,
		IndexOption = 7,
		FutureOption = 8,
		Index = 9,
		MarketStatistics = 10,
		MarketReport = 11,
		Calculated = 12,
		Strip = 13
	}

	/// <summary>
	/// Codes are short uppercase tokens, not readable names, so comparing them to feed text must
	/// match this exact casing.
	/// </summary>
	internal static class SecurityTypeCodes {
		public const string Equity = "EQUITY";
		public const string Spot = "SPOT";
		public const string EquityDepth = "EQTYDEPTH";
		public const string Future = "FUTURE";
		public const string SingleStockFuture = "SSFUTURE";
		public const string FutureDepth = "FUTDEPTH";
		public const string IndexOption = "IEOPTION";
		public const string FutureOption = "FOPTION";
		public const string Index = "INDEX";
		public const string MarketStatistics = "MKTSTATS";
		public const string MarketReport = "MKTRPT";
		public const string Calculated = "CALC";
		public const string Strip = "STRIP";
		/// <summary>
		/// This and every code below it has no SecurityType member of the same name.
		/// </summary>
		public const string SpreadDepth = "SPRDEPTH";
		public const string Forex = "FOREX";
		public const string Spread = "SPREAD";
		public const string StrategySpread = "STRATSPREAD";
		public const string IntermarketSpread = "ICSPREAD";
		public const string Mutual = "MUTUAL";
		public const string Money = "MONEY";
	}
}
