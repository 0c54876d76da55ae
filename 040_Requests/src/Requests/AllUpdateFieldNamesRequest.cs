/*
 * Builds a command with no arguments; the inherited Symbol is never written.
 */
#nullable enable

namespace Requests;

internal class AllUpdateFieldNamesRequest : SymbolCommandRequest
{
    public override string RawData => $"{Strings.AllUpdateFieldNamesCommand()}";
}
