// The vendor's names for the quote and session records the part holds under its own names in src/LorneRixClient.
global using MarketDataPriceLevel = LorneRixClient.Quote;
global using MarketDataSessionStanding = LorneRixClient.DailyStatistics;
global using TradingPlatform.BusinessLayer.Utils;
// The vendor's names for the account stream's order, position and trade: the part's own classes in src/LorneRixClient.
global using ValvatixOrderResponse = LorneRixClient.BrokerOrder;
global using ValvatixPosition = LorneRixClient.BrokerPosition;
global using ValvatixTrade = LorneRixClient.BrokerTrade;
// The client layer's exchange, resolved market (with its id builders CreateID and 낿), search hit and account summary:
// the part's REST exchange entry, market definition and summary and its account figures.
global using ValvatixExchange = LorneRix.Models.ExchangeDescription;
global using ValvatixSymbol = LorneRix.API.REST.Contracts.MarketDefinition;
global using ValvatixSearchSymbol = LorneRix.API.REST.Contracts.MarketSummary;
global using ValvatixAccountSummary = LorneRix.AccountInfo;
// An orders page's order (OrdersPage's OrderDto) is the part's REST order record.
global using OrderDto = LorneRix.Models.OrderStatus;
