// Stands in for: the instrument model of the maker's historical-data client library (not in the repository, not on
// NuGet). Only the member its callers read.
namespace HistoryGateway.Client.Models;

/// <summary>An instrument the historical-data service serves; FeedName names the exchange feed it comes from.</summary>
public class QInstrument
{
    public string FeedName { get; set; }
}
