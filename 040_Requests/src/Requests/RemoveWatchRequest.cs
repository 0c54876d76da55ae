/*
 * Builds a remove-watch command for the symbol on the Level1 socket.
 */
#nullable enable

namespace Requests;

internal class RemoveWatchRequest : SymbolCommandRequest
{
    public override string RawData => $"{Strings.RemoveWatchCommand()}{Symbol}";
}
