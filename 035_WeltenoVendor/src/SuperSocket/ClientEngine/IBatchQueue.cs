using System.Collections.Generic;

namespace SuperSocket.ClientEngine;

/// <summary>
/// The interface of batch queue
/// </summary>
public interface IBatchQueue<T>
{
	/// <summary>
	/// Enqueues the specified item.
	/// </summary>
	/// <param name="item">The item to be enqueued.</param>
	bool Enqueue(T item);

	/// <summary>
	/// Enqueues the specified items.
	/// </summary>
	/// <param name="items">The items to be enqueued.</param>
	bool Enqueue(IList<T> items);

	/// <summary>
	/// Gets a value indicating whether this instance is empty.
	/// </summary>
	/// <value><c>true</c> if this instance is empty; otherwise, <c>false</c>.</value>
	bool IsEmpty { get; }

	/// <summary>
	/// Gets the count.
	/// </summary>
	/// <value>The count.</value>
	int Count { get; }

	/// <summary>
	/// Tries the dequeue the specified items.
	/// </summary>
	/// <param name="outputItems">The list to which the dequeued items will be filled.</param>
	/// <returns>True if some items were dequeued</returns>
	bool TryDequeue(IList<T> outputItems);
}
