// The part's obfuscated files name the part's own clear-named classes by Hangul names. Where a name is used
// unqualified, it is joined here by an alias to the class that holds the same members (this build's reading of the
// callers; the types' JSON fields match what the callers read).
global using 낭냿 = 낭.ResponseMessage;
global using 낭냗 = 낭.OutgoingMessage;
global using 낭넏 = 낭.DepthLevel;
global using 낭넁 = 낭.DepthSnapshot;
global using 낭냚 = 낭.IndicatorData;
global using 낭냐 = BellaVio.Data.TradeRecord;
global using 낭냄 = BellaVio.Internal.SearchResult;
global using 낭냼 = BellaVio.Internal.ConnectionSettings;
global using 낭낲 = BellaVio.Contracts.ISymbolInfo;
global using 낭냧 = BellaVio.Contracts.IQuote;
global using 낭낿 = BellaVio.Contracts.QuoteReceivedHandler;
global using 낭낒 = BellaVio.Contracts.ItemsReceivedHandler;
global using 낭낭 = BellaVio.Contracts.ItemReceivedHandler;
global using 낭넊 = BellaVio.Contracts.낭넊;
global using 낭낫 = BellaVio.Contracts.낭낫;
global using MessageBase = 낭.MessageBase;
global using ISymbolDefinition = BellaVio.API.Contracts.ISymbolDefinition;
global using SymbolLeg = BellaVio.API.Contracts.StrategyLeg;
