// The trading side's Hangul names (and a few clear names of an older layer) that stand for the part's own
// clear-named classes, joined by alias where they are used unqualified (this build's reading of the callers: the
// aliased class holds the members and JSON fields the callers read and write).

// Account stream and replies.
global using 낭낺 = 낭.AccountState;
global using 낭냸 = 낭.AccountMargin;
global using 낭낚 = 낭.MarginSnapshot;
global using 낭넋 = BellaVio.Internal.BalancesResponse;
global using 낭냰 = BellaVio.Internal.UrlResponse;
global using 낭냍 = BellaVio.Internal.AccountOrderUpdatesResponse;
global using 낭냉 = BellaVio.Internal.OrderHistoryResponse;
global using 낭냪 = BellaVio.Models.ValratecOrderUpdateModel;
global using 낭넆 = BellaVio.Internal.PositionSetUpdatesResponse;
global using 낭냺 = BellaVio.Internal.StrategyParamsResponse;
global using 낭낳 = BellaVio.Internal.StrategyIdRangeResponse;
global using 낭냹 = BellaVio.Internal.StrategyIdResponse;
global using 낭낝 = 낭.ParamUpdatesResponse;

// Requests of the order-service client.
global using 낭내 = 낭.AccountTypeRequest;
global using 낭낯 = 낭.OrderRecordSearchRequest;
global using 낭냷 = 낭.StrategySelectorRequest;
global using 낭낟 = 낭.StrategySelector;
global using 낭낱 = 낭.AccountStateRequest;
global using 낭낪 = 낭.AccountDataRequest;
global using 낭냓 = 낭.BasicRequest;
global using 낭냊 = 낭.SingleOrderRequest;
global using 낭냵 = 낭.OrderSymbol;
global using 낭냙 = 낭.StrategyChangeRequest;
global using 낭냆 = 낭.ParamUpdate;
global using 낭냝 = BellaVio.Data.Transactions.ParameterBuilders.OrderRequestParameters;
global using 낭낢 = BellaVio.API.Contracts.PriceSettings;
global using OrderLeg = BellaVio.API.Contracts.PriceSettings;
global using OrderKind = 낭.낭넄;
global using StrategyKind = 낭.낭넄;

// Reply waiters.
global using 낭너 = BellaVio.Integration.ValratecResponseWaiter;
global using 낭냩 = BellaVio.Integration.ValratecRequestIdResponseWaiter;
global using 낭냠 = BellaVio.Integration.ValratecAnyResponseWaiter;

// Event handlers.
global using 낭냶 = BellaVio.Contracts.BalanceReceivedHandler;
global using 낭냎 = BellaVio.Contracts.UpdateReceivedHandler;
global using 낭낣 = BellaVio.Contracts.EntityReceivedHandler;
global using 낭냯 = BellaVio.Contracts.NotificationReceivedHandler;

// Strategies, their events and the order store.
global using 낭낾 = BellaVio.API.Contracts.StrategyEvent;
global using 낭낖 = BellaVio.API.Contracts.SubmitInfoEvent;
global using 낭냾 = BellaVio.API.Contracts.OrderStatusEvent;
global using 낭넇 = BellaVio.API.Contracts.StrategyInfoEvent;
global using 낭낓 = BellaVio.API.Contracts.StrategyInfo;
global using 낭납 = 낭.StrategyOrder;
global using 낭냁 = 낭.OrderStrategy;
global using 낭냬 = 낭.StrategyTracker;

// Positions, brackets and PnL.
global using 낭낤 = BellaVio.Integration.ValratecPositionsCache;
global using 낭냱 = BellaVio.Integration.ValratecPositionsCacheEntry;
global using 낭넑 = BellaVio.API.Contracts.PositionSet;
global using 낭낵 = BellaVio.API.Contracts.PositionEdit;
global using 낭났 = BellaVio.API.Contracts.PositionEntry;
global using ValratecPositionsChange = BellaVio.API.Contracts.PositionSet;
global using ValratecPositionEdit = BellaVio.API.Contracts.PositionEdit;
global using ValratecPositionRecord = BellaVio.API.Contracts.PositionEntry;
global using 낭낗 = BellaVio.Internal.PositionBracketsStore;
global using 낭낙 = BellaVio.Internal.PositionBrackets;
global using 낭냕 = BellaVio.Internal.PositionCalculatorStore;
global using 낭냀 = BellaVio.Internal.PositionCalculator;

// The strategy-id source.
global using 낭냭 = BellaVio.Integration.ValratecQueryLastDataResult;
global using ValratecLastDataQuery = 낭.낭냡;
global using ValratecLastDataRange = 낭.낭냖;
global using TradingPlatform.BusinessLayer.Utils;
