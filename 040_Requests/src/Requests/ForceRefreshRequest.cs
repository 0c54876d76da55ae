/*
 * Builds a refresh command followed directly by the symbol, with no separator.
 */
#nullable enable

namespace Requests;

internal class ForceRefreshRequest : SymbolCommandRequest
{
    public override string RawData => $"{Strings.ForceRefreshCommand()}{Symbol}";
}
