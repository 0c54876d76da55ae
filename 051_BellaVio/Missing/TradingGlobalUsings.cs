// The trading side's names (a few clear names of an older layer, and two Hangul names whose plain names would clash
// with the core's OrderRequestParameters and StrategyInfo) that stand for the part's own clear-named classes, joined by
// alias where they are used unqualified (this build's reading of the callers: the aliased class holds the members and
// JSON fields the callers read and write).

// Requests of the order-service client.
global using 낭냝 = BellaVio.Data.Transactions.ParameterBuilders.OrderRequestParameters;
global using OrderLeg = BellaVio.API.Contracts.PriceSettings;
global using OrderKind = 낭.낭넄;
global using StrategyKind = 낭.낭넄;

// Strategies, their events and the order store.
global using 낭낓 = BellaVio.API.Contracts.StrategyInfo;

// Positions, brackets and PnL.
global using ValratecPositionsChange = BellaVio.API.Contracts.PositionSet;
global using ValratecPositionEdit = BellaVio.API.Contracts.PositionEdit;
global using ValratecPositionRecord = BellaVio.API.Contracts.PositionEntry;

// The strategy-id source.
global using ValratecLastDataQuery = 낭.낭냡;
global using ValratecLastDataRange = 낭.낭냖;
global using TradingPlatform.BusinessLayer.Utils;
