/*
 * Keeps trading requests and synchronization passes apart. Each request registers its id, then
 * waits on a manual-reset event. TryBeginSynchronization resets that event only when no id is
 * registered, and EndSynchronization sets it again, releasing any waiting requests. A request
 * arriving during a synchronization therefore blocks in BeginRequest, while a synchronization
 * requested during active requests is refused rather than delayed.
 */
namespace LocalCopyTradingPanel.BusinessLayer.Synchronization
{
	using System.Collections.Generic;
	using System.Linq;
	using System.Threading;

	class CopyTradingThreadsSynchronizer
	{
		private readonly Logging.ILocalCopyLogger logger;

		/// <summary>
		/// Ids between BeginRequest and EndRequest. A duplicate id is stored once, so a single
		/// EndRequest removes it.
		/// </summary>
		private readonly HashSet<long> currentRequestsCache;

		private string currentRequestsString;

		private readonly object locker;

		private readonly ManualResetEventSlim synchronizationEvent;

		public CopyTradingThreadsSynchronizer(Logging.ILocalCopyLogger logger)
		{
			this.logger = logger;

			this.currentRequestsCache = new HashSet<long>();

			this.locker = new object();
			this.synchronizationEvent = new ManualResetEventSlim(true);
		}

		public void BeginRequest(TradingPlatform.BusinessLayer.RequestParameters requestParameters)
		{
			lock (this.locker)
			{
				this.currentRequestsCache.Add(requestParameters.RequestId);
				this.currentRequestsString = string.Join(',', this.currentRequestsCache);
			}

			this.logger.DebugLog(this.GetDebugName(), $"Request = {requestParameters}, Is sync active now = {!this.synchronizationEvent.IsSet}", nameof(BeginRequest));

			// The id is registered before waiting, so TryBeginSynchronization refuses from this
			// point on. If the token is cancelled, Wait throws and the id stays registered until
			// EndRequest.
			this.synchronizationEvent.Wait(requestParameters.CancellationToken);
		}

		public void EndRequest(TradingPlatform.BusinessLayer.RequestParameters requestParameters)
		{
			lock (this.locker)
			{
				this.currentRequestsCache.Remove(requestParameters.RequestId);
				this.currentRequestsString = string.Join(',', this.currentRequestsCache);
			}

			this.logger.DebugLog(this.GetDebugName(), $"Request = {requestParameters}", nameof(EndRequest));
		}

		public bool TryBeginSynchronization()
		{
			lock (this.locker)
			{
				if (this.currentRequestsCache.Any())
				{
					this.logger.DebugLog(this.GetDebugName(), "Synchronization is skipped because some trading requests are being processed", nameof(TryBeginSynchronization));
					return false;
				}

				this.synchronizationEvent.Reset();
			}

			return true;
		}

		public void EndSynchronization()
		{
			this.synchronizationEvent.Set();
		}

		private string GetDebugName()
		{
			return $"{nameof(CopyTradingThreadsSynchronizer)}. Processing requests: {string.Join(',', this.currentRequestsString)}";
		}
	}
}
