/*
 * Builds a news source list command from the content type character, which defaults to 't', and
 * the request id.
 */
#nullable enable

namespace Requests;

internal sealed class NewsListRequest : NewsRequest
{
    public override FeedResponseType ResponceType => FeedResponseType.NewsList;

    public override string RawData => $"{Strings.NewsListCommand()}{ResponceContentType}{Strings.FieldSeparator()}{RequestId}";
}
