/*
 * Builds a price-level watch command from the symbol and MaxPriceLevels, sent on the Level2
 * socket.
 */
#nullable enable

namespace Requests;

internal class PriceLevelWatchRequest : SymbolCommandRequest
{
    public override FeedSocketType SocketType => FeedSocketType.Level2;

    public override string RawData => $"{Strings.PriceLevelWatchCommand()}{Symbol}{Strings.FieldSeparator()}{MaxPriceLevels}";

    public string MaxPriceLevels { get; set; }
}
