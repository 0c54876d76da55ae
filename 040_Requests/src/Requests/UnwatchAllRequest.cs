/*
 * Builds an unwatch-all command with no arguments; the inherited Symbol is never written.
 */
#nullable enable

namespace Requests;

internal class UnwatchAllRequest : SymbolCommandRequest
{
    public override string RawData => $"{Strings.UnwatchAllCommand()}";
}
