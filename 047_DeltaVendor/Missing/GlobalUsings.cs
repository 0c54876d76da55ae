// Names the part's files use for types that stand under another name in this build (see the 047 notes).
global using DeltaVendor.API.Common;
global using SymbolKind = DeltaVendor.API.Common.DeltaSymbolType;
global using Channels = Delta.API.Channels;
global using 냶;
global using TradingPlatform.BusinessLayer.Utils;
