// The vendor's names for the quote and session records the part holds under obfuscated names in src/_.
global using MarketDataPriceLevel = 낷.Quote;
global using MarketDataSessionStanding = 낷.DailyStatistics;
global using TradingPlatform.BusinessLayer.Utils;
// The vendor's names for the account stream's order, position and trade: the part's own classes in src/_.
global using ValvatixOrderResponse = 낷.BrokerOrder;
global using ValvatixPosition = 낷.BrokerPosition;
global using ValvatixTrade = 낷.BrokerTrade;
// The client layer's exchange, resolved market (with its id builders CreateID and 낿), search hit and account summary:
// the part's REST exchange entry, market definition and summary and its account figures.
global using ValvatixExchange = LorneRix.Models.ExchangeDescription;
global using ValvatixSymbol = LorneRix.API.REST.Contracts.MarketDefinition;
global using ValvatixSearchSymbol = LorneRix.API.REST.Contracts.MarketSummary;
global using ValvatixAccountSummary = LorneRix.AccountInfo;
// An orders page's order (OrdersPage's OrderDto) is the part's REST order record.
global using OrderDto = LorneRix.Models.OrderStatus;
