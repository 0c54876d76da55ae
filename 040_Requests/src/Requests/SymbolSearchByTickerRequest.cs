#nullable enable

namespace Requests;

/// <summary>
/// Market symbol filter by ticker symbol. Returns a list of tickers matching args.
/// </summary>
internal class SymbolSearchByTickerRequest : SymbolSearchRequest
{
    public override FeedResponseType ResponceType => FeedResponseType.SymbolSearch;

    public override string RawData => $"{Strings.SymbolByTickerCommand()}{SearchString}{Strings.FieldSeparator()}{RequestId}";
}
