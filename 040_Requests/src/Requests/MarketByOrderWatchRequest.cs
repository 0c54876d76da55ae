/*
 * Builds a market-by-order watch command for the symbol, sent on the Level2 socket.
 */
#nullable enable

namespace Requests;

internal class MarketByOrderWatchRequest : SymbolCommandRequest
{
    public override FeedSocketType SocketType => FeedSocketType.Level2;

    public override string RawData => $"{Strings.MarketByOrderWatchCommand()}{Symbol}";
}
