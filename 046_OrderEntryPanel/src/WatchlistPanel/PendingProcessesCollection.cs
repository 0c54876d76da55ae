using System.Collections.Generic;
using System.Linq;

namespace WatchlistPanel
{
	/// <summary>
	///		Pending process is the indicator calculation process, which requires data loading. It is the process, so it can be aborted.
	/// </summary>
	class PendingCacheItemProcess
	{
		/// <summary>
		///		Calculation process. To get data of indicator it must be transoformed into the correct object type 
		///		<see cref="IndicatorCalculationCacheItem"/>
		/// </summary>
		public object Process { get; set; }
		/// <summary>
		///		Determines is operation aborted or not.
		/// </summary>
		public bool IsCanceled { get; set; }
		/// <summary>
		///		Return string description of pending process. The description combine it <seealso cref="IsCanceled"/> state
		///		and string description of <see cref="Process"/>
		/// </summary>
		/// <returns>Description of pending process</returns>
		public override string ToString()
		{
			// Example: a process whose text is "X" and that was aborted prints "X True".
			return $"{Process} {IsCanceled}";
		}
	}

	/// <summary>
	/// Thread-safe list of pending loads; every member takes the same lock.
	/// </summary>
	class PendingProcessesCollection
	{
		private readonly List<PendingCacheItemProcess> cache;
		readonly object locker;
		public bool IsLoading
		{
			get
			{
				lock (locker)
				{
					// A canceled entry can stay in the list, so loading means any entry that is
					// not canceled, not an empty list.
					return cache.Any(p => !p.IsCanceled);
				}
			}
		}
		public PendingCacheItemProcess[] Items
		{
			get
			{
				lock (locker)
				{
					// Returns a copy so callers can enumerate without holding the lock while other
					// threads add or remove.
					return cache.ToArray();
				}
			}
		}

		public PendingProcessesCollection()
		{
			cache = new List<PendingCacheItemProcess>();
			locker = new object();
		}

		public void Add(PendingCacheItemProcess process)
		{
			lock (locker)
			{
				cache.Add(process);
			}
		}
		public void Remove(PendingCacheItemProcess process)
		{
			lock (locker)
			{
				_ = cache.Remove(process);
			}
		}
		public void Clear()
		{
			lock (locker)
			{
				cache.Clear();
			}
		}
	}
}
