namespace CoinbaseProVendor.Net
{
    /// <summary>
    /// The feed's socket: a WebSocket4Net socket for the given address (its state, open/close/error/message events,
    /// Open, Close and Send).
    /// </summary>
    internal class WebSocketWrapper : WebSocket4Net.WebSocket
    {
        public WebSocketWrapper(string url)
            : base(url)
        {
        }
    }
}
