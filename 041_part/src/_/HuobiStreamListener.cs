/*
 * Receives parsed stream messages for one key and forwards each non-null message with its stream
 * metadata to MessageReceived subscribers. Both constructors use the given key as Id; the manager
 * key pairs either the product type or the key itself with the HuobiGlobalFutureLib library.
 */
using System;
using StreamConnectionManager.Abstractions;
using StreamConnectionManager.Models;

namespace 낰;
internal class HuobiStreamListener : IStreamListener
{
    public string Id => _id;
    public StreamConnectionManagerKey ManagerKey => _managerKey;

    internal event Action<StreamMetadata, object> MessageReceived;

    private readonly string _id;
    private readonly StreamConnectionManagerKey _managerKey;

    public HuobiStreamListener(string privateKey, string productType)
    {
        _id = privateKey;
        _managerKey = new StreamConnectionManagerKey(productType, StreamConnectionLibrary.HuobiGlobalFutureLib);
    }

    public HuobiStreamListener(string privateKey)
    {
        _id = privateKey;
        _managerKey = new StreamConnectionManagerKey(privateKey, StreamConnectionLibrary.HuobiGlobalFutureLib);
    }

    /// <summary>
    /// Null messages are dropped here, so handlers never receive a null message.
    /// </summary>
    public void OnMessage(StreamMetadata streamMetadata, object message)
    {
        if (message == null)
        {
            return;
        }
        MessageReceived?.Invoke(streamMetadata, message);
    }

    public void OnStreamReconnected(StreamConnectionKey streamConnectionKey)
    {
    }
}
