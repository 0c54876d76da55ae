/*
 * Builds the same remove-watch text as RemoveWatchRequest: the command followed by the symbol.
 */
#nullable enable

namespace Requests;

internal class UnwatchRequest : SymbolCommandRequest
{
    public override string RawData => $"{Strings.RemoveWatchCommand()}{Symbol}";
}
