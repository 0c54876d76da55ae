// Written for 044 from src/LorneRixClient's DictionaryStorage and OrderStorage, which implement it: the part's keyed store of the
// items its account stream keeps (find by id, put, take out, list).
namespace LorneRixClient;

internal interface IItemStorage<T0>
{
    bool TryGet(string key, out T0 item);

    void Add(string key, T0 item);

    bool TryRemove(string key, out T0 item);

    System.Collections.Generic.IList<T0> GetAll();
}
