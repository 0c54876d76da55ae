#nullable enable

namespace Requests;

/// <summary>Base class for news requests.</summary>
internal abstract class NewsRequest : RequestBase
{
    protected const string ColonSeparator = ":";

    public override FeedSocketType SocketType => FeedSocketType.News;

    /// <summary>
    /// Gets the character indicating the response content type. Defaults to 't'.
    /// </summary>
    public char ResponceContentType { get; private set; }

    /// <summary>
    /// Sets the content type to 't' for every news request, and it cannot be changed later.
    /// </summary>
    public NewsRequest()
    {
        ResponceContentType = 't';
    }
}
