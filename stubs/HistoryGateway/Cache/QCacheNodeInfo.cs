// Stands in for: the file-node model of the maker's historical-data client library (not in the repository, not on
// NuGet): one entry of a cache-server folder listing. Only the members its callers read.
namespace HistoryGateway.Client.Models.Cache;

/// <summary>A file on the history cache server: its name in the folder and the UTC start of the day it covers.</summary>
public class QCacheNodeInfo
{
    public string Name { get; set; }

    public DateTime DateTime { get; set; }
}
