using StreamConnectionManager.Models;

namespace StreamConnectionManager.Business.EqualityComparers;

/// <summary>
/// Stream identity for listener routing: the stream name (the manager counts subscriptions by
/// name, and parsed messages carry the name but not always the arguments).
/// </summary>
internal class StreamMetadataEqualityComparer : IEqualityComparer<StreamMetadata>
{
    public bool Equals(StreamMetadata x, StreamMetadata y)
    {
        if (ReferenceEquals(x, y))
            return true;
        if (x is null || y is null)
            return false;

        return string.Equals(x.Name, y.Name, StringComparison.Ordinal);
    }

    public int GetHashCode(StreamMetadata obj) => obj?.Name?.GetHashCode() ?? 0;
}
