namespace 낙;

using BinanceAPI.Clients.Models;

/// <summary>Loads one page of a symbol's history items from a time on (Unix milliseconds); the end bounds the slice.</summary>
internal delegate Task<BinanceResponse<T[]>> 낙냫<T>(string symbol, long startTime, long endTime, CancellationToken token);
