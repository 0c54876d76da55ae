namespace 낙;

using BinanceAPI.Models.Trading;

/// <summary>Takes one part of a history load (a symbol's items, null when it failed); isLast marks the final part.</summary>
internal delegate void HistoryPartLoadedHandler(IList<IBinanceUniqueObject> items, bool isLast);
