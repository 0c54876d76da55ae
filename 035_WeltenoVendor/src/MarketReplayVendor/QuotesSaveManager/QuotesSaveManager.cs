/*
 * Buffers one symbol's incoming quotes in a concurrent queue and writes them in batches to history
 * storage from a long-running background task. SaveQuote enqueues each quote and, once more than
 * 10000 are waiting, sets the event that wakes the task. The task snapshots the queue, converts
 * each quote with the subclass's CreateHistoryItem, saves them as one interval and then removes
 * that many quotes from the head. Until they are removed, queued quotes can be read back for a
 * time range with GetNotSavedQuotesAsHistory. Nothing is written until StartSavingTask has started
 * the loop.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.History.Storage;
using TradingPlatform.BusinessLayer.Utils;


namespace MarketReplayVendor.QuotesSaveManager
{
	abstract class QuotesSaveManager<T> : IQuotesSaveManagerGetHistory
		where T : MessageQuote
	{
		protected string SymbolId;
		/// <summary>
		/// Start of the next saved interval. It begins at default(DateTime) and becomes the
		/// previous interval's end after each save.
		/// </summary>
		private DateTime lastSavedQuoteDate;
		private readonly ConcurrentQueue<T> quotesQueue;
		private readonly HistoryStorage historyStorage;
		private readonly ManualResetEventSlim manualResetEventSlim;
		protected abstract IHistoryItem CreateHistoryItem(T quote);
		protected abstract HistoryDescription GetDescription();

		public QuotesSaveManager(string symbolId, HistoryStorage historyStorage)
		{
			quotesQueue = new ConcurrentQueue<T>();
			manualResetEventSlim = new ManualResetEventSlim();
			SymbolId = symbolId;
			this.historyStorage = historyStorage;
		}

		public void SaveQuote(T quote)
		{
			quotesQueue.Enqueue(quote);
			// The task wakes only once the count passes 10000, so smaller backlogs wait in memory
			// until a later quote pushes the count past that limit.
			if (quotesQueue.Count > 10000)
				manualResetEventSlim.Set();
		}

		public void StartSavingTask(CancellationToken token)
		{
			Task.Factory.StartNew(() =>
			{
				while (!token.IsCancellationRequested)
				{
					List<IHistoryItem> quotesToSave = new List<IHistoryItem>();
					try
					{
						manualResetEventSlim.Wait(token);
						if (token.IsCancellationRequested)
							break;


						DateTime currentDatetime = default(DateTime);

						// This is a snapshot taken from the head. The finally block dequeues the
						// same number of quotes from the head, so quotes enqueued meanwhile at the
						// tail stay for the next batch.
						foreach (T quote in quotesQueue.ToArray())
						{
							if (token.IsCancellationRequested)
								return;

							var processedQuote = CreateHistoryItem(quote);
							quotesToSave.Add(processedQuote);
							// This sets the end one tick past the last quote's time, so the end
							// falls after that quote. For example, a last quote at 10:00:00 gives
							// an end of 10:00:00 plus 100 ns.
							currentDatetime = quote.Time.AddTicks(1);
						}

						if (token.IsCancellationRequested)
							break;

						historyStorage.Save(new HistoryInterval()
						{
							Description = GetDescription(),
							History = quotesToSave.ToList(),
							Interval = new Interval<DateTime>(lastSavedQuoteDate, currentDatetime)
						}, true);

						lastSavedQuoteDate = currentDatetime;
						// The next quote that arrives while more than 10000 are queued sets the
						// event again.
						manualResetEventSlim.Reset();
					}
					catch (Exception exception)
					{
						Core.Instance.Loggers.Log(exception, null, LoggingLevel.Error, null);
					}
					finally
					{
						// Processed quotes leave the queue only here, so they stay visible while being saved.
						for (int i = 0; i < quotesToSave.Count; i++)
							quotesQueue.TryDequeue(out _);
					}
				}
			}, token, TaskCreationOptions.LongRunning, TaskScheduler.Default);
		}

		public HistoryInterval GetNotSavedQuotesAsHistory(DateTime from, DateTime to)
		{
			return new HistoryInterval
			{
				History = quotesQueue
					.Where(q => q.Time >= from)
					.Where(q => q.Time < to)
					.Select(q => CreateHistoryItem(q))
					.ToList()
			};
		}
	}
}
