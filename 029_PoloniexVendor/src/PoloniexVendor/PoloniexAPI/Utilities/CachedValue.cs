using System;
using System.Threading;
using System.Threading.Tasks;

namespace PoloniexVendor.PoloniexAPI.Utilities
{
	/// <summary>
	/// Keeps a value produced by an asynchronous factory and refreshes it once it is older than the given lifetime.
	/// </summary>
	internal class CachedValue<T>
	{
		/// <summary>
		/// Caches a value from an async factory and rebuilds it once it is older than the lifetime.
		/// </summary>
		private T _value;
		private long _lifetime;
		private Func<Task<T>> _factory;
		private long _lastUpdate;
		private object _syncRoot;
		private AutoResetEvent _resetEvent;

		/// <summary>
		/// Constructor
		/// </summary>
		/// <param name="lifetime">The lifetime of the value in ticks.</param>
		/// <param name="factory">Produces a new value.</param>
		public CachedValue(long lifetime, Func<Task<T>> factory)
		{
			_lifetime = lifetime;
			_factory = factory;
			_syncRoot = new object();
			// Starts signalled so the first caller gets in at once; the event works as a
			// one-at-a-time gate.
			_resetEvent = new AutoResetEvent(true);
		}

		/// <summary>
		/// Returns the cached value, refreshing it first when it is missing or expired.
		/// </summary>
		public async Task<T> GetValueAsync()
		{
			// WaitOne blocks the thread, not the async flow, and admits a single caller until Set
			// below.
			_resetEvent.WaitOne();
			// WaitOne on an AutoResetEvent has already reset it, so this Reset changes nothing.
			_resetEvent.Reset();

			try
			{
				// Lifetime is in DateTime ticks of 100 ns, so 10,000,000 means one second. A
				// value-type T is never null, so only age triggers a refresh.
				if (_value == null || DateTime.Now.Ticks - _lastUpdate > _lifetime)
					await RefreshAsync();
			}
			finally
			{
				// Released in finally, so a failing factory does not leave other callers blocked
				// forever.
				_resetEvent.Set();
			}

			// Read after the gate is released, so a refresh started by another caller may replace
			// it before return.
			return _value;
		}

		private async Task RefreshAsync()
		{
			_value = await _factory();
			// The timestamp is set only after the factory succeeds, so a failed refresh is retried
			// on the next call.
			_lastUpdate = DateTime.Now.Ticks;
		}
	}
}
