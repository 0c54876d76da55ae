/*
 * Builds a regional watch command for the symbol on the Level1 socket.
 */
#nullable enable

namespace Requests;

internal class RegionalWatchRequest : SymbolCommandRequest
{
    public override string RawData => $"{Strings.RegionalWatchCommand()}{Symbol}";
}
