/*
 * Builds a level 2 unwatch command, sent on the Level2 socket instead of the Level1 default.
 */
#nullable enable

namespace Requests;

internal class Level2RemoveWatchRequest : SymbolCommandRequest
{
    public override FeedSocketType SocketType => FeedSocketType.Level2;

    public override string RawData => $"{Strings.Level2RemoveWatchCommand()}{Symbol}";
}
