namespace CoinbaseProVendor.Models
{
    /// <summary>
    /// Base of the feed messages the stream delivers (ticker day bars, Level2 changes); the feed's "type" tag is read
    /// through JsonResponse.
    /// </summary>
    abstract class CoinbaseWebsocketMessage : Base.JsonResponse
    {
    }
}
