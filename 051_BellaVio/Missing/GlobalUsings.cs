// Names the part's files use unqualified for classes that stand elsewhere: a Hangul-named update class of
// BellaVio.Contracts, and the message base, symbol definition and leg under the names the callers give them.
global using 낭낫 = BellaVio.Contracts.낭낫;
global using MessageBase = 낭.MessageBase;
global using ISymbolDefinition = BellaVio.API.Contracts.ISymbolDefinition;
global using SymbolLeg = BellaVio.API.Contracts.StrategyLeg;
