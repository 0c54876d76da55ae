/*
 * Page of results whose items come from the JSON orders array and are exposed through Items.
 */
using Newtonsoft.Json;

namespace 낰;

internal class OrdersPage<T> : PagedData<T>
{
    private T[] orders;

    [JsonProperty("orders")]
    public T[] Orders
    {
        get { return orders; }
        set { orders = value; }
    }

    internal override T[] Items { get => Orders; }
}
