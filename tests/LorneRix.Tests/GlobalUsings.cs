// The part's names of its quote and session records (its own aliases, 044_T4Proto/Missing/GlobalUsings.cs).
global using MarketDataPriceLevel = 낷.Quote;
global using MarketDataSessionStanding = 낷.DailyStatistics;
