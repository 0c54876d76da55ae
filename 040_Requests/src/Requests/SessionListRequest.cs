/*
 * Builds a session list command on the admin socket, with the request id appended directly and no
 * separator.
 */
#nullable enable

namespace Requests;

internal class SessionListRequest : RequestBase
{
    public override FeedSocketType SocketType => FeedSocketType.Admin;

    public override FeedResponseType ResponceType => FeedResponseType.AdminData;

    public override string RawData => $"{Strings.SessionListCommand()}{RequestId}";
}
