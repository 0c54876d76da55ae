/*
 * Asks to subscribe or unsubscribe a set of streams under one id, with an optional callback.
 */
namespace StreamConnectionManager.Models;

public record StreamSubscriptionItem(string StreamId, StreamMetadata[] Streams, bool IsSubscribe, Action Callback = null);
