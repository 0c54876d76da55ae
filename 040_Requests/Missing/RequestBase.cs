namespace Requests
{
    /// <summary>
    /// Base of the named request classes (the named form of IQFeedClient.LookupRequest): the channel, the answer kind, the line
    /// to write and the id that routes the answer back. Written from its subclasses.
    /// </summary>
    internal abstract class RequestBase
    {
        public abstract FeedSocketType SocketType { get; }

        public abstract FeedResponseType ResponceType { get; }

        public abstract string RawData { get; }

        public long RequestId { get; set; }
    }

    /// <summary>A command that gets no answer of its own (watch/unwatch); named form of IQFeedClient.IQFeedRequest.</summary>
    internal abstract class CommandRequest
    {
        public abstract FeedSocketType SocketType { get; }

        public abstract string RawData { get; }
    }

    /// <summary>Base of the symbol searches, on the lookup channel; subclasses set the line.</summary>
    internal abstract class SymbolSearchRequest : RequestBase
    {
        public override FeedSocketType SocketType => FeedSocketType.Lookup;

        public string SearchString { get; set; }
    }
}
