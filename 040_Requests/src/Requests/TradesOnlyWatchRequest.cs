/*
 * Builds a trades-only watch command for the symbol on the Level1 socket.
 */
#nullable enable

namespace Requests;

internal class TradesOnlyWatchRequest : SymbolCommandRequest
{
    public override string RawData => $"{Strings.TradesOnlyWatchCommand()}{Symbol}";
}
