/*
 * Loads history records for a key from one-day pieces held by a remote cache and merges them into
 * one list. LoadHistory asks GetNodesInRange for the pieces that overlap the range, then calls
 * LoadNode for each piece, which lets callers share a download already in flight. DownloadNode
 * reads from the local file cache unless a refresh is requested; otherwise it downloads the piece
 * and stores a copy in the background. ReadStream decompresses the Brotli CSV and passes the
 * reader to the subclass's ReadRecords. Node lists are cached per key for an hour.
 */
using App.Strings;
using Quantower.API.Client.Business.Http;
using Quantower.API.Client.Models;
using Quantower.API.Client.Models.Cache;
using System;
using System.Collections;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using CsvHelper;
using CsvHelper.Configuration;
using CsvHelper.Configuration.Attributes;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace ZalteVik.HistoryCache
{
	internal abstract class HistoryCacheLoader<T> : IDisposable
	{
		private class NodeCacheEntry
		{
			public QCacheNodeInfo[] Nodes { get; set; }

			public DateTime CreationTime { get; set; }
		}

		/// <summary>
		/// Each piece covers this span from its start time. The span drives both range filtering
		/// and the end of the loaded range.
		/// </summary>
		protected readonly TimeSpan NodeDuration = TimeSpan.FromDays(1.0);

		private readonly TimeSpan _nodeListLifetime = TimeSpan.FromHours(1.0);

		private QCacheClient _client;

		private IFileNodeCache _cache;

		/// <summary>
		/// Downloads in flight, keyed by piece, range and refresh flag. Each entry is removed when
		/// its task completes.
		/// </summary>
		private readonly IDictionary<string, Task<IEnumerable<T>>> _pendingLoads;

		private readonly object _pendingLock;

		private readonly ConcurrentDictionary<string, NodeCacheEntry> _nodeCache;

		protected abstract IEnumerable<T> ReadRecords(CsvReader csvReader, Interval<DateTime> interval, CancellationToken cancellationToken);

		protected HistoryCacheLoader(QCacheClient client, IFileNodeCache cache)
		{
			_client = client;
			_cache = cache;
			_pendingLoads = new Dictionary<string, Task<IEnumerable<T>>>();
			_pendingLock = new object();
			_nodeCache = new ConcurrentDictionary<string, NodeCacheEntry>();
		}

		/// <summary>
		/// Returns null when the node list cannot be fetched, when no piece overlaps, or when
		/// cancellation is seen. Otherwise it returns all records in piece order. A failing piece
		/// is logged and skipped, so the list can have gaps.
		/// </summary>
		protected IEnumerable<T> LoadHistory(string historyKey, Interval<DateTime> range, bool again, CancellationToken cancellationToken, out QCacheNodeInfo[] cachedNodes)
		{
			cachedNodes = GetNodesInRange(historyKey, range, cancellationToken);
			if (cachedNodes == null || !cachedNodes.Any())
			{
				return null;
			}
			if (cancellationToken.IsCancellationRequested)
			{
				return null;
			}
			List<T> result = new List<T>();
			QCacheNodeInfo[] array = cachedNodes;
			for (int i = 0; i < array.Length; i++)
			{
				QCacheNodeInfo node = array[i];
				try
				{
					if (cancellationToken.IsCancellationRequested)
					{
						return null;
					}
					IEnumerable<T> enumerable = LoadNode(historyKey, node, range, again, cancellationToken);
					if (enumerable != null)
					{
						result.AddRange(enumerable);
					}
				}
				catch (Exception value)
				{
					Core.Instance.Loggers.Log(value);
				}
			}
			return result;
		}

		private IEnumerable<T> LoadNode(string historyKey, QCacheNodeInfo node, Interval<DateTime> range, bool again, CancellationToken cancellationToken)
		{
			string key = historyKey + StringTable.낦() + node.Name;
			string pendingKey = key + "|" + range.From.Ticks + "|" + range.To.Ticks + "|" + again;
			Task<IEnumerable<T>> task;
			// Concurrent callers asking for the same piece with the same range and refresh flag
			// share one task, so it is downloaded once.
			lock (_pendingLock)
			{
				if (!_pendingLoads.TryGetValue(pendingKey, out task))
				{
					// The download gets CancellationToken.None, so one caller cancelling does not
					// abort a task that others share.
					_pendingLoads.Add(pendingKey, task = Task.Run(() => DownloadNode(key, node, range, again, CancellationToken.None)));
				}
			}
			task.ContinueWith(t =>
			{
				lock (_pendingLock)
				{
					_pendingLoads.Remove(pendingKey);
				}
			});
			// Cancellation only stops this caller's wait. WaitAny then throws, LoadHistory logs
			// the exception, and the next turn of its loop returns null.
			Task.WaitAny(new Task[] { task }, cancellationToken);
			return task.GetResultWithoutContextCapturing();
		}

		private IEnumerable<T> DownloadNode(string path, QCacheNodeInfo node, Interval<DateTime> range, bool again, CancellationToken cancellationToken)
		{
			Stream stream;
			// A refresh deletes the cached file first and then always downloads.
			if (again)
			{
				_cache.낿(path, cancellationToken);
			}
			else if (_cache.낿(path, out stream))
			{
				if (stream != null)
				{
					return ReadStream(stream, range, cancellationToken);
				}
				return null;
			}
			Stream stream2 = _client.DownloadFile(path, out string error, cancellationToken);
			if (!string.IsNullOrEmpty(error))
			{
				Core.Instance.Loggers.Log(StringTable.낽() + node.Name + StringTable.냵() + error);
			}
			if (stream2 == null)
			{
				return null;
			}
			// The cache writer seeks the copy back to the start itself, so only the original is
			// rewound here before parsing.
			MemoryStream copy = new MemoryStream();
			stream2.CopyTo(copy);
			stream2.Seek(0L, SeekOrigin.Begin);
			Task.Run(delegate
			{
				_cache.낿(path, copy);
			}, cancellationToken);
			return ReadStream(stream2, range, cancellationToken);
		}

		private IEnumerable<T> ReadStream(Stream stream, Interval<DateTime> range, CancellationToken cancellationToken)
		{
			using BrotliStream brotliStream = new BrotliStream(stream, CompressionMode.Decompress);
			CsvReader csvReader = new CsvReader(new StreamReader(brotliStream), new CsvConfiguration(CultureInfo.InvariantCulture)
			{
				CountBytes = false,
				IgnoreReferences = true,
				TrimOptions = TrimOptions.None
			});
			// The first row is read as the header, so ReadRecords can access fields by column
			// name.
			csvReader.Read();
			csvReader.ReadHeader();
			return ReadRecords(csvReader, range, cancellationToken);
		}

		/// <summary>
		/// Running downloads are not stopped. Only the map of shared tasks is cleared, and the
		/// client and cache references are dropped.
		/// </summary>
		public void Dispose()
		{
			_client = null;
			_cache = null;
			lock (_pendingLock)
			{
				_pendingLoads.Clear();
			}
		}

		/// <summary>
		/// A list younger than one hour is reused: one created at 10:00 serves until 10:59:59, and
		/// at 11:00 the check fails and it is fetched again. Failures are not cached, so the next
		/// call retries.
		/// </summary>
		private QCacheNodeInfo[] GetNodes(string historyKey, CancellationToken cancellationToken)
		{
			DateTime dateTimeUtcNow = Core.Instance.TimeUtils.DateTimeUtcNow;
			if (_nodeCache.TryGetValue(historyKey, out NodeCacheEntry entry) && dateTimeUtcNow - _nodeListLifetime < entry.CreationTime)
			{
				return entry.Nodes;
			}
			QOperationResult<QCacheNodeInfo[]> result = _client.GetNodes(historyKey + StringTable.냚(), cancellationToken);
			if (!result.IsSuccess || result.Value == null)
			{
				if (!string.IsNullOrEmpty(result.ErrorText))
				{
					Core.Instance.Loggers.Log(result.ErrorText);
				}
				return null;
			}
			entry = new NodeCacheEntry
			{
				Nodes = result.Value,
				CreationTime = dateTimeUtcNow
			};
			_nodeCache.AddOrUpdate(historyKey, entry, (string _, NodeCacheEntry _) => entry);
			return result.Value;
		}

		private QCacheNodeInfo[] GetNodesInRange(string historyKey, Interval<DateTime> range, CancellationToken cancellationToken)
		{
			QCacheNodeInfo[] array = GetNodes(historyKey, cancellationToken);
			if (array == null)
			{
				return null;
			}
			// Keeps each piece whose one-day span from its start time overlaps the range, as
			// judged by Interval.Intersect.
			return array.Where((QCacheNodeInfo t) => !range.Intersect(new Interval<DateTime>(t.DateTime, t.DateTime + NodeDuration)).IsEmpty).ToArray();
		}

		/// <summary>
		/// Needs at least one node, because First throws on an empty list. The span runs from the
		/// first piece's start to the last piece's end and is clamped to the range. Pieces starting
		/// on day 3 and day 5 span day 3 00:00 to day 6 00:00, so a range of day 3 12:00 to day 5
		/// 18:00 comes back unchanged. A bound equal to the default DateTime is left unclamped.
		/// </summary>
		protected Interval<DateTime> GetLoadedRange(IList<QCacheNodeInfo> nodes, Interval<DateTime> range)
		{
			DateTime dateTime = nodes.First().DateTime;
			DateTime dateTime2 = nodes.Last().DateTime + NodeDuration;
			if (dateTime != default && dateTime < range.From)
			{
				dateTime = range.From;
			}
			if (dateTime2 != default && dateTime2 > range.To)
			{
				dateTime2 = range.To;
			}
			return new Interval<DateTime>(dateTime, dateTime2);
		}
	}
}
