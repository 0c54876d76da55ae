/*
 * Shares one T per cache endpoint. Acquire builds it on the first request from the creator and a
 * file cache for the endpoint's host, and later requests get the same instance. Release disposes
 * it once the pool-wide reference count drops to zero.
 */
using System;
using System.Collections.Generic;
using System.IO;
using App.Strings;
using Quantower.API.Client.Business.Http;

namespace ZalteVik.HistoryCache
{
	internal class CacheClientPool<T> where T : class, IDisposable
	{
		private readonly Func<QCacheClient, IFileNodeCache, T> _creator;

		private readonly IDictionary<string, T> _instances;

		private readonly object _lock;

		private int _referenceCount;

		internal CacheClientPool(Func<QCacheClient, IFileNodeCache, T> creator)
		{
			_creator = creator;
			_instances = new Dictionary<string, T>();
			_lock = new object();
		}

		public T Acquire(QCacheClient client)
		{
			// Without a creator nothing can be built, so callers get null instead of an exception.
			if (_creator == null)
			{
				return null;
			}
			lock (_lock)
			{
				if (!_instances.TryGetValue(client.BaseEndpoint, out var value))
				{
					string text = Path.Combine(StringTable.냎(), new Uri(client.BaseEndpoint).Host);
					_instances.Add(client.BaseEndpoint, value = _creator(client, new FileNodeCache(text)));
				}
				_referenceCount += 1;
				return value;
			}
		}

		/// <summary>
		/// The argument is the BaseEndpoint string that Acquire used as its key. An unknown key
		/// returns early and leaves the count unchanged.
		/// </summary>
		public void Release(string client)
		{
			T val = null;
			lock (_lock)
			{
				if (!_instances.TryGetValue(client, out var value))
				{
					return;
				}
				_referenceCount -= 1;
				if (_referenceCount == 0)
				{
					_instances.Remove(client);
					val = value;
				}
			}
			// Dispose runs after the lock is released, so a slow teardown does not block other
			// Acquire or Release calls.
			val?.Dispose();
		}
	}
}
