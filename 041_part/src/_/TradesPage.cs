/*
 * Page of results whose items come from the JSON trades array and are exposed through Items.
 */
using Newtonsoft.Json;

namespace 낰;

internal class TradesPage<T> : PagedData<T>
{
    private T[] trades;

    [JsonProperty("trades")]
    public T[] Trades
    {
        get { return trades; }
        set { trades = value; }
    }

    internal override T[] Items { get => Trades; }
}
