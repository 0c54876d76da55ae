namespace 낙;

using BinanceAPI.Clients.Models;

/// <summary>Loads one page of history items between two times (Unix milliseconds).</summary>
internal delegate Task<BinanceResponse<T[]>> 낙냲<T>(long startTime, long endTime, CancellationToken token);
