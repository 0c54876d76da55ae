// The part's names of its models (its own aliases, 029_PoloniexVendor/Missing/GlobalUsings.cs).
global using PoloniexOrder = 낷.Order;
global using PoloniexPosition = 낷.MarginPosition;
global using PoloniexQuoteLevelII = PoloniexVendor.PoloniexAPI.PoloniexOrderBookUpdate;
global using PoloniexSubscribeType = PoloniexVendor.PoloniexSubscriptionChannel;
