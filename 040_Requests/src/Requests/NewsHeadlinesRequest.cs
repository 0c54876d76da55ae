/*
 * Builds a headline search command from source and symbol lists, a result limit and a date range,
 * sent on the news socket.
 */
#nullable enable

using System.Globalization;

namespace Requests;

/// <summary>
/// News Headlines. Search headlines by source/symbol and date range.
/// </summary>
internal sealed class NewsHeadlinesRequest : NewsRequest
{
    private const string Format = "yyyyMMdd";

    public override FeedResponseType ResponceType => FeedResponseType.NewsHeadlines;

    public IEnumerable<string> Sources { get; set; }

    public IEnumerable<string> Symbols { get; set; }

    public int Limit { get; set; }

    public DateTime From { get; set; }

    public DateTime To { get; set; }

    public override string RawData
    {
        get
        {
            // string.Join throws ArgumentNullException when Sources or Symbols is null and writes
            // an empty field when either is empty; From and To form one field joined by
            // RangeSeparator, both written in NewsDateFormat under the invariant culture.
            return $"{Strings.NewsHeadlinesCommand()}{string.Join(Strings.ListSeparator(), Sources)}{Strings.FieldSeparator()}{string.Join(Strings.ListSeparator(), Symbols)}{Strings.FieldSeparator()}{ResponceContentType}{Strings.FieldSeparator()}{Limit}{Strings.FieldSeparator()}{From.ToString(Strings.NewsDateFormat(), CultureInfo.InvariantCulture)}{Strings.RangeSeparator()}{To.ToString(Strings.NewsDateFormat(), CultureInfo.InvariantCulture)}{Strings.FieldSeparator()}{RequestId}";
        }
    }
}
