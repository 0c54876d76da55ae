// The part's names of its quote and session records, of the account stream's order, position and trade and of a
// resolved market (its own aliases, 044_T4Proto/Missing/GlobalUsings.cs).
global using MarketDataPriceLevel = LorneRixClient.Quote;
global using MarketDataSessionStanding = LorneRixClient.DailyStatistics;
global using ValvatixOrderResponse = LorneRixClient.BrokerOrder;
global using ValvatixPosition = LorneRixClient.BrokerPosition;
global using ValvatixTrade = LorneRixClient.BrokerTrade;
global using ValvatixSymbol = LorneRix.API.REST.Contracts.MarketDefinition;
