/*
 * Pairs one listener with the connection manager it is registered with, so subscribe and
 * unsubscribe calls can be forwarded without passing the listener each time.
 */
using StreamConnectionManager.Abstractions;
using StreamConnectionManager.Models;
using System;

namespace BybitV5API.ConnectionManager.WebSocketManager
{
    internal readonly struct BybitWebSocketManagerItem
    {
        internal BybitStreamListener Listener { get; }
        internal IStreamConnectionManager Manager { get; }

        public BybitWebSocketManagerItem(BybitStreamListener listener, IStreamConnectionManager streamConnectionManager)
        {
            Listener = listener;
            Manager = streamConnectionManager;
        }

        /// <summary>
        /// Forwards to the manager with the stored listener and hands the callback on unchanged.
        /// </summary>
        internal void Unsubscribe(StreamMetadata[] streams, Action callback)
        {
            Manager.Unsubscribe(Listener, streams, callback);
        }

        internal void Subscribe(StreamMetadata[] streams, Action callback)
        {
            Manager.Subscribe(Listener, streams, callback);
        }
    }
}
