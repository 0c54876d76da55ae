#nullable enable

namespace Requests;

/// <summary>
/// Sends the full message with the specified ID.
/// </summary>
internal sealed class NewsStoryRequest : NewsRequest
{
    public override FeedResponseType ResponceType => FeedResponseType.NewsStory;

    /// <summary>Gets or sets the message ID to get the full message for.</summary>
    public string Id { get; set; }

    /// <summary>Gets or sets the delivery address.</summary>
    public string DeliverTo { get; set; }

    /// <summary>
    /// Sets DeliverTo to empty so the field is sent blank instead of printing null.
    /// </summary>
    public NewsStoryRequest()
    {
        DeliverTo = string.Empty;
    }

    public override string RawData
    {
        get
        {
            // The field order is id, content type, delivery address, then request id.
            return $"{Strings.NewsStoryCommand()}{Id}{Strings.FieldSeparator()}{ResponceContentType}{Strings.FieldSeparator()}{DeliverTo}{Strings.FieldSeparator()}{RequestId}";
        }
    }
}
