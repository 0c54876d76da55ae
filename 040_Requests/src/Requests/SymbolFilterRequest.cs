#nullable enable

namespace Requests;

/// <summary>
/// Market symbol filter by symbol attributes. Returns a list of tickers matching criteria.
/// </summary>
internal class SymbolFilterRequest : SymbolSearchRequest
{
    public override FeedResponseType ResponceType => FeedResponseType.SymbolSearch;

    /// <summary>
    /// Five fields in fixed order (search field, search text, filter type, filter value, request
    /// id), so the order must not change.
    /// </summary>
    public override string RawData => $"{Strings.SymbolFilterCommand()}{FieldToSearch}{Strings.FieldSeparator()}{SearchString}{Strings.FieldSeparator()}{FilterType}{Strings.FieldSeparator()}{FilterValue}{Strings.FieldSeparator()}{RequestId}";

    /// <summary>Gets or sets the field used to search.</summary>
    public string FieldToSearch { get; set; }

    /// <summary>Gets or sets the filter type used in the search.</summary>
    public string FilterType { get; set; }

    /// <summary>Gets or sets the filter value to search for.</summary>
    public string FilterValue { get; set; }
}
