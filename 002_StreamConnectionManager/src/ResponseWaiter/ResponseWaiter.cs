using System.Collections.Concurrent;

namespace Mitano.Utilities.ResponseWaiter;

/// <summary>
/// Matches replies to requests by key: a caller registers a key, runs its send action and blocks
/// until CheckResponse delivers a reply with an equal key, the timeout passes or the token is
/// cancelled. Keys compare with their own Equals/GetHashCode.
/// </summary>
public class ResponseWaiter<TKey>
{
    private readonly TimeSpan timeout;
    private readonly ConcurrentDictionary<TKey, PendingResponse> pending;

    public ResponseWaiter(TimeSpan timeout)
    {
        this.timeout = timeout;
        this.pending = new ConcurrentDictionary<TKey, PendingResponse>();
    }

    /// <summary>
    /// Returns true when a reply of type TResponse arrived in time.
    /// </summary>
    public bool WaitResponseAfter<TResponse>(Action action, TKey key, out TResponse response, CancellationToken cancellationToken)
    {
        if (WaitResponseAfter(action, key, out object received, cancellationToken) && received is TResponse typed)
        {
            response = typed;
            return true;
        }

        response = default;
        return false;
    }

    /// <summary>
    /// The wait is registered before the action runs, so a reply arriving during the send is
    /// not lost. A later wait on an equal key replaces an earlier one.
    /// </summary>
    public bool WaitResponseAfter(Action action, TKey key, out object response, CancellationToken cancellationToken)
    {
        var item = new PendingResponse();
        pending[key] = item;

        try
        {
            action();

            try
            {
                item.Event.Wait(timeout, cancellationToken);
            }
            catch (OperationCanceledException)
            {
                // cancelled: no reply
            }

            response = item.Received ? item.Response : null;
            return item.Received;
        }
        finally
        {
            pending.TryRemove(new KeyValuePair<TKey, PendingResponse>(key, item));
            item.Event.Dispose();
        }
    }

    /// <summary>
    /// Hands a reply to the caller waiting on its key. Returns false when nobody waits for it.
    /// </summary>
    public bool CheckResponse(TKey key, object response)
    {
        if (key is null || !pending.TryRemove(key, out var item))
            return false;

        item.Response = response;
        item.Received = true;

        try
        {
            item.Event.Set();
        }
        catch (ObjectDisposedException)
        {
            // the waiter gave up at the same moment
        }

        return true;
    }

    public bool CheckResponse(IResponse<TKey> response)
    {
        return response is not null && CheckResponse(response.Key, response);
    }

    private sealed class PendingResponse
    {
        public readonly ManualResetEventSlim Event = new(false);
        public volatile bool Received;
        public object Response;
    }
}
