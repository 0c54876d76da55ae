// The part's names of its quote and session records, of the account stream's order, position and trade and of a
// resolved market (its own aliases, 044_T4Proto/Missing/GlobalUsings.cs).
global using MarketDataPriceLevel = 낷.Quote;
global using MarketDataSessionStanding = 낷.DailyStatistics;
global using ValvatixOrderResponse = 낷.BrokerOrder;
global using ValvatixPosition = 낷.BrokerPosition;
global using ValvatixTrade = 낷.BrokerTrade;
global using ValvatixSymbol = LorneRix.API.REST.Contracts.MarketDefinition;
