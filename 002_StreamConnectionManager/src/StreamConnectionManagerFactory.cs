/*
 * Shares one manager per manager key across listeners: registering creates and caches a manager on
 * first use, then adds the listener, while unregistering removes the listener and, once none
 * remain, drops the manager from the cache and disposes it. A single lock serializes both
 * operations over the static dictionary.
 */
using StreamConnectionManager.Abstractions;
using StreamConnectionManager.Business;
using StreamConnectionManager.Models;

namespace StreamConnectionManager;

public static class StreamConnectionManagerFactory
{
    private static readonly IDictionary<StreamConnectionManagerKey, IListenerSupportStreamConnectionManager> managersCache = new Dictionary<StreamConnectionManagerKey, IListenerSupportStreamConnectionManager>();
    private static readonly object registrationLocker = new();

    public static IStreamConnectionManager RegisterListener(IStreamListener listener, StreamConnectionManagerConfig config)
    {
        lock (registrationLocker)
        {
            if (!managersCache.TryGetValue(listener.ManagerKey, out var manager))
                managersCache.Add(listener.ManagerKey, manager = new StreamConnectionManager.Business.StreamConnectionManager(config));

            manager.AddListener(listener);

            return manager;
        }
    }

    public static void UnregisterListener(IStreamListener listener)
    {
        lock (registrationLocker)
        {
            if (!managersCache.TryGetValue(listener.ManagerKey, out var manager))
                return;

            manager.RemoveListener(listener);

            if (manager.Listeners.Any())
                return;

            // Removing the entry before disposing means a later registration for this key builds a
            // fresh manager.
            managersCache.Remove(listener.ManagerKey);

            manager.Dispose();
        }
    }
}
