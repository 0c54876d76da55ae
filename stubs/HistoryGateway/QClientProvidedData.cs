// Stands in for: the "provided data" flags of the maker's historical-data client library (not in the repository, not
// on NuGet): which kinds of history a client asks the service for, and the realtime kinds (quote, level2, day bar,
// last; 022 names them).
namespace HistoryGateway.Client.Models;

[Flags]
public enum QClientProvidedData
{
    Trades = 1,
    Candles = 2,
    VolumeAnalysis = 8,
    Quotes = 16,
    Quote = 32,
    Level2 = 64,
    DayBar = 128,
    Last = 256,
    All = Trades | Candles | VolumeAnalysis | Quotes
}
