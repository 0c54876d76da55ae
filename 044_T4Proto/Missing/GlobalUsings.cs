// The vendor's names for the quote and session records the part holds under obfuscated names in src/_.
global using MarketDataPriceLevel = 낷.Quote;
global using MarketDataSessionStanding = 낷.DailyStatistics;
global using TradingPlatform.BusinessLayer.Utils;
// The chart reply's bar (src/_/ChartResponse.cs) is the vendor's Candle.
global using 낷냼 = LorneRix.Models.Candle;
