namespace TradingPlatform.BusinessLayer.Utils.Storage;

/// <summary>
/// Creates the local storage a storage wrapper keeps its data in: the implementation a part of the program provides
/// (e.g. the SQLite storages), or the given in-memory one when no part provides one.
/// </summary>
internal static class LocalStorageFactory
{
    internal static T Create<T>(Func<T> inMemory)
        where T : class, ILocalStorage
    {
        var type = PartsLoader.FindTypes<T>().FirstOrDefault(t => t.Assembly != typeof(LocalStorageFactory).Assembly && t.GetConstructor(Type.EmptyTypes) != null);
        return type != null ? (T)Activator.CreateInstance(type) : inMemory();
    }
}
