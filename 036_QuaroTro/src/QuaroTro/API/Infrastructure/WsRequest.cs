/*
 * Base for outgoing requests; each instance takes the next id from one static counter shared by
 * all subclasses, starting at 1, and Interlocked keeps concurrent increments distinct.
 */
using System.Text.Json.Serialization;
using System.Threading;

namespace QuaroTro.API.Infrastructure;

internal abstract class WsRequest
{
    private long id_Field;

    private static long _id;

    [JsonPropertyName("id")]
    public long Id
    {
        get
        {
            return id_Field;
        }
        set
        {
            id_Field = value;
        }
    }

    public WsRequest()
    {
        Id = Interlocked.Increment(ref _id);
    }
}
