/*
 * Builds a level 2 watch command for the symbol on the Level2 socket.
 */
#nullable enable

namespace Requests;

internal class Level2WatchRequest : SymbolCommandRequest
{
    public override FeedSocketType SocketType => FeedSocketType.Level2;

    public override string RawData => $"{Strings.Level2WatchCommand()}{Symbol}";
}
