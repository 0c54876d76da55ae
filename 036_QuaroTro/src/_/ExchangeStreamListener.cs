/*
 * Receives parsed stream messages from the connection manager and forwards each non-null one to
 * OnMessageReceived handlers. Its id, paired with the ClientWebSocket library, forms the manager
 * key.
 */
using StreamConnectionManager.Abstractions;
using StreamConnectionManager.Models;
using System;
using System.Net.WebSockets;
using System.Text.Json;

namespace 냂
{
    internal class ExchangeStreamListener : IStreamListener
    {
        internal event Action<StreamMetadata, object> OnMessageReceived;
        private readonly string id;
        private readonly StreamConnectionManagerKey managerKey;
        public string Id => id;
        public StreamConnectionManagerKey ManagerKey => managerKey;
        public ExchangeStreamListener(string id, string brokerWebsocketRouteUrl)
        {
            this.id = id;
            this.managerKey = new StreamConnectionManagerKey(id, StreamConnectionLibrary.ClientWebSocket);
        }
        public void OnMessage(StreamMetadata streamMetadata, object message)
        {
            // Null messages are dropped here, so handlers never receive one.
            if (message is null)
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
