using System.Collections;

namespace TradingPlatform.BusinessLayer.Utils;

/// <summary>
/// A collection that keeps at most a given number of items: adding one more drops the oldest. Safe to add to from one
/// thread while another enumerates (an enumeration walks a copy).
/// </summary>
public class LimitedCollection<T> : ICollection<T>
{
    private readonly LinkedList<T> items = new();

    public LimitedCollection(int capacity)
    {
        if (capacity < 1)
            throw new ArgumentOutOfRangeException(nameof(capacity));
        this.Capacity = capacity;
    }

    public int Capacity { get; }

    public int Count
    {
        get
        {
            lock (this.items)
                return this.items.Count;
        }
    }

    public bool IsReadOnly => false;

    public void Add(T item)
    {
        lock (this.items)
        {
            this.items.AddLast(item);
            while (this.items.Count > this.Capacity)
                this.items.RemoveFirst();
        }
    }

    public bool Remove(T item)
    {
        lock (this.items)
            return this.items.Remove(item);
    }

    public void Clear()
    {
        lock (this.items)
            this.items.Clear();
    }

    public bool Contains(T item)
    {
        lock (this.items)
            return this.items.Contains(item);
    }

    public void CopyTo(T[] array, int arrayIndex)
    {
        lock (this.items)
            this.items.CopyTo(array, arrayIndex);
    }

    public IEnumerator<T> GetEnumerator()
    {
        T[] copy;
        lock (this.items)
            copy = this.items.ToArray();
        return ((IEnumerable<T>)copy).GetEnumerator();
    }

    IEnumerator IEnumerable.GetEnumerator() => this.GetEnumerator();
}
