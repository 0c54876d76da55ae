/*
 * Builds a watch command followed directly by the symbol, sent on the Level1 socket.
 */
#nullable enable

namespace Requests;

internal class WatchRequest : SymbolCommandRequest
{
    public override string RawData => $"{Strings.WatchCommand()}{Symbol}";
}
