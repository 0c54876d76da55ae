// Stands in for: the "provided data" flags of the maker's historical-data client library (not in the repository, not
// on NuGet): which kinds of history a client asks the service for.
namespace HistoryGateway.Client.Models;

[Flags]
public enum QClientProvidedData
{
    Trades = 1,
    Candles = 2,
    VolumeAnalysis = 8,
    Quotes = 16,
    All = Trades | Candles | VolumeAnalysis | Quotes
}
