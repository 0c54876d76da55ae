#nullable enable

namespace Requests;

/// <summary>
/// Market symbol filter by security name. Returns a list of tickers matching args.
/// </summary>
internal class SymbolSearchByNameRequest : SymbolSearchRequest
{
    public override FeedResponseType ResponceType => FeedResponseType.SymbolSearch;

    public override string RawData => $"{Strings.SymbolByNameCommand()}{SearchString}{Strings.FieldSeparator()}{RequestId}";
}
