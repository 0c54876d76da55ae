using System.Threading;

namespace BellaVio.Integration;

/// <summary>
/// Hands out sequential numbers from a range returned by the query and fetches a new range once the
/// current limit is reached.
/// </summary>
internal class ValratecQueryLastDataResult {
    private readonly ValratecLastDataQuery query;
    private ValratecLastDataRange range;
    private long current;

    public ValratecQueryLastDataResult(ValratecLastDataQuery lastDataQuery) {
        query = lastDataQuery;
    }

    internal bool TryInitialize(CancellationToken token, out string error)
    {
        Refresh(token, out error);
        if(range != null)
        {
            return range.From.HasValue && range.Limit.HasValue;
        }

        return false;
    }

    /// <summary>
    /// Values run from From + 1 up to Limit. At Limit the range is fetched again and its From is
    /// returned. Example: From 5, Limit 7 yields 6, 7, then the new From. TryInitialize must have
    /// succeeded first, because range is read here. When the refresh fails, null is returned and
    /// error tells why.
    /// </summary>
    internal long? Next(CancellationToken token, out string error)
    {
        long? result;
        lock(this)
        {
            error = null;
            result = range.Limit;
            long value = current;
            if (result <= value)
            {
                // A failed refresh hands out no number: current is the limit, already handed out.
                if (!Refresh(token, out error))
                {
                    return null;
                }
            }
            else
            {
                current++;
            }

            result = current;
        }

        return result;
    }

    private bool Refresh(CancellationToken token, out string error)
    {
        ValratecLastDataRange fetched = query.Execute(token, out error);
        // When the query fails, current and range keep their previous values.
        if (fetched == null || !fetched.From.HasValue || !fetched.Limit.HasValue) {
            if (string.IsNullOrEmpty(error)) {
                error = "결과가 없습니다.";
            }

            return false;
        }

        range = fetched;
        current = range.From.Value;
        return true;
    }
}
