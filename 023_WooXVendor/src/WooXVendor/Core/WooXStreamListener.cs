/*
 * Receives parsed stream messages from the connection manager and forwards the non-null ones to
 * OnMessageReceived subscribers. Its Id is the API key, and its manager key pairs a second string
 * with the System.Net WebSocket library. The single-argument constructor uses the API key for both
 * values.
 */
namespace WooXVendor.Core
{
   using StreamConnectionManager.Abstractions;
using StreamConnectionManager.Models;
using System;

class WooXStreamListener : IStreamListener
{
    private readonly string id;
    private readonly StreamConnectionManagerKey managerKey;

    public string Id => id;

    public StreamConnectionManagerKey ManagerKey => managerKey;

    internal event Action<StreamMetadata, object> OnMessageReceived;

    public WooXStreamListener(string apiKey, string isolatedMarginSymbol)
    {
        id = apiKey;
        managerKey = new StreamConnectionManagerKey(isolatedMarginSymbol, StreamConnectionLibrary.SystemNetWebSocket);
    }

    public WooXStreamListener(string apiKey) : this(apiKey, apiKey)
    {
    }

    public void OnMessage(StreamMetadata streamMetadata, object message)
    {
        if (message == null)
        {
            return;
        }

        OnMessageReceived?.Invoke(streamMetadata, message);
    }

    public void OnStreamReconnected(StreamConnectionKey streamConnectionKey)
    {
    }
}
}
