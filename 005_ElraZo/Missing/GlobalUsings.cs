// The part's files use these namespaces without naming them (ElraZo.Trading calls IsNanOrDefault; the watch-list models
// name SingleOrArrayConverter; ElraZo.Reports calls the REST client's extensions).
global using TradingPlatform.BusinessLayer.Utils;
global using ElraZo.JsonConverters;
global using ElraZo.RestApi;
