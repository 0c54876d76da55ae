// The part's files use these namespaces without naming them (ElraZo.2 calls IsNanOrDefault; the watch-list models
// name SingleOrArrayConverter).
global using TradingPlatform.BusinessLayer.Utils;
global using ElraZo.JsonConverters;
