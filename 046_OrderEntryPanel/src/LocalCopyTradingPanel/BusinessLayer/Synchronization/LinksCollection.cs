/*
 * Holds parent and child id links in two dictionaries that share each record, one keyed by parent
 * and one by child, so lookups work both ways. Link refuses an id already used on its side, so
 * each id is in at most one link. Unlink removes a link at once or, when not forced, only stamps
 * an unlink time; a five-second timer then sweeps out stamped records older than five seconds.
 */
namespace LocalCopyTradingPanel.BusinessLayer.Synchronization
{
	using System;
	using System.Collections.Generic;
	using System.Linq;
	using System.Threading;
	using TradingPlatform.BusinessLayer;

	/// <summary>
	/// Represents 1 to 1 links.
	/// </summary>
	public class LinksCollection : IDisposable
	{
		private readonly Dictionary<string, LinksRecord> directCache;

		private readonly Dictionary<string, LinksRecord> reverseCache;

		private readonly object locker;

		private readonly TimeSpan duration;

		private readonly Timer timer;

		/// <summary>
		/// Snapshot copied under the lock, mapping parent ids to child ids. Later changes do not
		/// show in it.
		/// </summary>
		public Dictionary<string, string> All
		{
			get
			{
				lock (this.locker)
				{
					return this.directCache.Values.ToDictionary(i => i.Id1, i => i.Id2);
				}
			}
		}

		public LinksCollection()
		{
			this.directCache = new Dictionary<string, LinksRecord>();
			this.reverseCache = new Dictionary<string, LinksRecord>();

			this.locker = new object();
			this.duration = TimeSpan.FromSeconds(5);
			this.timer = new Timer(this.OnTimerCallback, null, this.duration, this.duration);
		}

		public bool Link(string parentId, string childId)
		{
			if (string.IsNullOrEmpty(parentId) || string.IsNullOrEmpty(childId))
			{
				return false;
			}

			lock (this.locker)
			{
				if (this.directCache.ContainsKey(parentId) || this.reverseCache.ContainsKey(childId))
				{
					return false;
				}

				var record = new LinksRecord(parentId, childId);

				this.directCache.Add(parentId, record);
				this.reverseCache.Add(childId, record);

				return true;
			}
		}

		public void Unlink(string parentId, string childId, bool isForced = true)
		{
			lock (this.locker)
			{
				if (isForced)
				{
					// Forced removal drops whatever records the two keys hold, without checking
					// that they form one link.
					this.directCache.Remove(parentId);
					this.reverseCache.Remove(childId);
					return;
				}

				if (!this.directCache.TryGetValue(parentId, out var record) || !this.reverseCache.TryGetValue(childId, out record))
				{
					return;
				}

				record.UnlinkTime = Core.Instance.TimeUtils.DateTimeUtcNow;
			}
		}

		public bool TryGetDirect(string parentId, out string childId)
		{
			childId = default;

			lock (this.locker)
			{
				if (!this.directCache.TryGetValue(parentId, out var record))
				{
					return false;
				}

				childId = record.Id2;

				return true;
			}
		}

		public bool TryGetReverse(string childId, out string parentId)
		{
			parentId = default;

			lock (this.locker)
			{
				if (!this.reverseCache.TryGetValue(childId, out var record))
				{
					return false;
				}

				parentId = record.Id1;

				return true;
			}
		}

		public bool ContainsDirect(string parentId)
		{
			lock (this.locker)
			{
				return this.directCache.ContainsKey(parentId);
			}
		}

		public bool ContainsReverse(string childId)
		{
			lock (this.locker)
			{
				return this.reverseCache.ContainsKey(childId);
			}
		}

		public void Clear()
		{
			lock (this.locker)
			{
				this.directCache.Clear();
				this.reverseCache.Clear();
			}
		}

		public void Dispose()
		{
			this.timer.Change(Timeout.Infinite, Timeout.Infinite);
		}

		/// <summary>
		/// Records are gathered first and removed afterwards because a dictionary cannot change
		/// while it is enumerated. Take a record unlinked 2 s after a tick: the next tick sees 3 s
		/// elapsed and keeps it, and the one after sees 8 s and removes it. Removal therefore takes
		/// between 5 and 10 seconds.
		/// </summary>
		private void OnTimerCallback(object? state)
		{
			lock (this.locker)
			{
				var records = new List<LinksRecord>();

				var currentTime = Core.Instance.TimeUtils.DateTimeUtcNow;
				foreach (var record in this.directCache.Values)
				{
					if (record.UnlinkTime == default || currentTime - record.UnlinkTime < this.duration)
					{
						continue;
					}

					records.Add(record);
				}

				foreach (var record in records)
				{
					this.directCache.Remove(record.Id1);
					this.reverseCache.Remove(record.Id2);
				}
			}
		}

		// Internal model, because unlink time is volatile.
		private record LinksRecord(string Id1, string Id2)
		{
			public DateTime UnlinkTime { get; set; }
		}
	}
}
