/*
 * Keeps one calculation item per indicator and active symbol, and answers watchlist cell requests
 * with either the indicator's current value or a status text. AddIndicator and AddSymbol fill this
 * grid of groups and items, marking each new item WaitingForProcessing with RequireReloading set.
 * TickAsync later pushes every flagged item to the buffer processor that the constructor starts.
 * GetLineValue and GetLabelValue only read items, but they promote an item to Processed once its
 * indicator returns a value and reports enough data. RemoveIndicator, RemoveSymbol, CheckSymbols
 * and Dispose abort pending processes before dropping items.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;

namespace WatchlistPanel
{
	class IndicatorsCalculationCache: IDisposable
	{
		/// <summary>
		/// Status texts shown in place of a number; both value getters map each item status to one
		/// of these, and the "Initializing..." text is also the default result when no item exists.
		/// </summary>
		private const string WAITING_FOR_PROCESSING_CACHE_ITEM_STATUS = "Initializing...";
		private const string START_LOADING_CACHE_ITEM_STATUS = "Loading...";
		private const string WAITING_FOR_BARS_CACHE_ITEM_STATUS = "No enough data...";
		private const string PREPARE_TO_CALCULATE_CACHE_ITEM_STATUS = "Calculating...";
		private const string NOT_ALLOWED_BY_LICENSE_CACHE_ITEM_STATUS = "N/A by license";

		/// <summary>
		/// Indicators allow to customize what indicators must be calculated
		/// </summary>
		public List<IndicatorDescription> Indicators { get; }

		/// <summary>
		/// Receives items from TickAsync through Push and holds their pending processes, which
		/// IsDataLoading and LoadingIndicators read; it is started in the constructor and stopped
		/// in Dispose.
		/// </summary>
		private readonly IndicatorItemsBufferProcessor bufferProcessor;

		/// <summary>
		/// AddSymbol skips fake and already present symbols, so each symbol appears here at most
		/// once.
		/// </summary>
		private readonly List<Symbol> activeSymbols;
		/// <summary>
		/// Cache indicator for any symbol.
		/// </summary>
		private readonly Dictionary<IndicatorDescription, IndicatorCacheItemsGroup> cache;

		/// <summary>
		/// true if any want-to-be-calculated indicator is in loading state
		/// </summary>
		public bool IsDataLoading => bufferProcessor.IsLoading;
		/// <summary>
		/// List of all loading indicators
		/// </summary>
		public List<IndicatorDescription> LoadingIndicators
		{
			// Each process object is cast to IndicatorCalculationCacheItem, so anything pushed to
			// the buffer processor must be of that type; the same indicator appears once for every
			// symbol still loading.
			get => bufferProcessor.AllProcesses
				.Where(p => p != null && !p.IsCanceled)
				.Select(p => ((IndicatorCalculationCacheItem)p.Process).IndicatorDescription)
				.ToList();
		}

		public IReadOnlyList<Symbol> ActiveSymbols => activeSymbols.AsReadOnly();
		/// <summary>
		/// Constructor
		/// </summary>
		public IndicatorsCalculationCache()
		{
			Indicators = new List<IndicatorDescription>();
			bufferProcessor = new IndicatorItemsBufferProcessor();
			activeSymbols = new List<Symbol>();
			cache = new Dictionary<IndicatorDescription, IndicatorCacheItemsGroup>();
			bufferProcessor.Start();
		}

		/// <summary>
		/// Returns value for given indicator, instrument and line level index
		/// </summary>
		/// <param name="refer"></param>
		/// <param name="symbol"></param>
		/// <param name="lineIndex"></param>
		/// <param name="requireFormattedValue"></param>
		/// <param name="offset"></param>
		/// <param name="roundValueToSymbolTickSize"></param>
		/// <returns></returns>
		public ValueProvider GetLineValue(IndicatorDescription refer, Symbol symbol, int lineIndex, bool requireFormattedValue, int offset, bool roundValueToSymbolTickSize)
		{
			(double value, string formattedValue) result = (double.NaN, WAITING_FOR_PROCESSING_CACHE_ITEM_STATUS);
			// A missing group or a missing item for the symbol yields NaN with the
			// "Initializing..." text, whatever requireFormattedValue says.
			if (!cache.TryGetValue(refer, out IndicatorCacheItemsGroup indicatorGroup)
				|| !indicatorGroup.IndicatorCache.TryGetValue(symbol, out IndicatorCalculationCacheItem cacheItem))
			{
				return new ValueProvider(result.value, result.formattedValue);
			}

			// An indicator with no symbol attached counts as not yet loaded: the value stays NaN
			// and only the status text is reported.
			if (cacheItem.Indicator?.Symbol != null)
			{
				result.value = cacheItem.Indicator.GetValue(offset, lineIndex);
				if (!double.IsNaN(result.value))
				{
					if(roundValueToSymbolTickSize)
					{
						result.value = symbol.RoundPriceToTickSize(result.value);
					}
					// Reading a value is what moves an item to Processed, and only when the value
					// is not NaN and the item reports enough data.
					if (cacheItem.IsEnoughForCalculation)
					{
						cacheItem.ProcessStatus = IndicatorCalculationCacheItemStatus.Processed;
					}
				}
			}

			if (requireFormattedValue)
			{
				// A Processed item whose value is NaN falls to the default arm and keeps the
				// "Initializing..." text; a rounded value is formatted by the indicator's
				// FormatPrice, an unrounded one in the current culture, e.g. 1.5 becomes "1,5"
				// under a comma-decimal culture.
				result.formattedValue = cacheItem.ProcessStatus switch
				{
					IndicatorCalculationCacheItemStatus.Processed when !double.IsNaN(result.value)
						=> roundValueToSymbolTickSize
							? cacheItem.Indicator?.FormatPrice(result.value)
							: result.value.ToString(System.Globalization.CultureInfo.CurrentCulture),
					IndicatorCalculationCacheItemStatus.WaitingForProcessing => WAITING_FOR_PROCESSING_CACHE_ITEM_STATUS,
					IndicatorCalculationCacheItemStatus.StartLoading => START_LOADING_CACHE_ITEM_STATUS,
					IndicatorCalculationCacheItemStatus.WaitingForBars => WAITING_FOR_BARS_CACHE_ITEM_STATUS,
					IndicatorCalculationCacheItemStatus.PrepareToCalculate => PREPARE_TO_CALCULATE_CACHE_ITEM_STATUS,
					IndicatorCalculationCacheItemStatus.NotAllowedByLicense => NOT_ALLOWED_BY_LICENSE_CACHE_ITEM_STATUS,
					_ => result.formattedValue
				};
			}

			return new ValueProvider(result.value, result.formattedValue);
		}
		public ValueProvider GetLabelValue(IndicatorDescription refer, Symbol symbol, string labelId)
		{
			// The default Value is a fresh non-null object, so callers can tell a missing item
			// only by the status text.
			ValueProvider result = new ValueProvider(new object(), WAITING_FOR_PROCESSING_CACHE_ITEM_STATUS);
			if (!cache.TryGetValue(refer, out IndicatorCacheItemsGroup indicatorGroup)
				|| !indicatorGroup.IndicatorCache.TryGetValue(symbol, out IndicatorCalculationCacheItem cacheItem))
			{
				return result;
			}
			if (cacheItem.Indicator?.Symbol != null)
			{
				result = cacheItem.Indicator.GetLabelValue(labelId);
				if (result.Value != null && cacheItem.IsEnoughForCalculation)
				{
					cacheItem.ProcessStatus = IndicatorCalculationCacheItemStatus.Processed;
				}
			}

			// Unlike GetLineValue, the text is always chosen by status, and a Processed item keeps
			// the formatted text the indicator supplied for the label.
			result.FormattedValue = cacheItem.ProcessStatus switch
			{
				IndicatorCalculationCacheItemStatus.Processed => result.FormattedValue,
				IndicatorCalculationCacheItemStatus.WaitingForProcessing => WAITING_FOR_PROCESSING_CACHE_ITEM_STATUS,
				IndicatorCalculationCacheItemStatus.StartLoading => START_LOADING_CACHE_ITEM_STATUS,
				IndicatorCalculationCacheItemStatus.WaitingForBars => WAITING_FOR_BARS_CACHE_ITEM_STATUS,
				IndicatorCalculationCacheItemStatus.PrepareToCalculate => PREPARE_TO_CALCULATE_CACHE_ITEM_STATUS,
				IndicatorCalculationCacheItemStatus.NotAllowedByLicense => NOT_ALLOWED_BY_LICENSE_CACHE_ITEM_STATUS,
				_ => result.FormattedValue
			};

			return result;
		}
		/// <summary>
		/// Adds new indicator and creates cache items for all active symbols.
		/// </summary>
		/// <param name="indicatorDescription"></param>
		public void AddIndicator(IndicatorDescription indicatorDescription, IList<SettingItem> indicatorSettings = null)
		{
			// Each description may be added once; a second add throws ArgumentException.
			if (cache.ContainsKey(indicatorDescription))
			{
				throw new ArgumentException("IndicatorDescription already exist");
			}

			IndicatorCacheItemsGroup indicatorGroup = new IndicatorCacheItemsGroup(indicatorDescription);
			cache[indicatorDescription] = indicatorGroup;
			// Every active symbol gets its own indicator instance using the group's
			// TimeAggregation; ProcessCacheItems only flags it, so loading starts on a later
			// TickAsync.
			foreach (Symbol symbol in activeSymbols)
			{
				if (!cache[indicatorDescription].IndicatorCache.ContainsKey(symbol))
				{
					IndicatorCalculationCacheItem cacheItem = new IndicatorCalculationCacheItem
					{
						Indicator = Core.Instance.Indicators.CreateIndicator(indicatorDescription.IndicatorInfo),
						IndicatorDescription = indicatorDescription,
						Symbol = symbol,
						TimeAggregation = cache[indicatorDescription].TimeAggregation,
					};
					cache[indicatorDescription].IndicatorCache[symbol] = cacheItem;
					ProcessCacheItems(cacheItem);
				}
			}

			// With null settings the group keeps the settings it was created with.
			if (indicatorSettings != null)
			{
				indicatorGroup.Settings = indicatorSettings;
			}

			// A timeframe change only flags the item, so the next TickAsync pushes it again; a
			// settings change requeues only items that lack enough data.
			indicatorGroup.OnTimeframeChanged += (IndicatorCalculationCacheItem cacheItem) =>
			{
				cacheItem.RequireReloading = true;
			};
			indicatorGroup.OnSettingsChanged += () => IndicatorGroup_OnSettingsChanged(indicatorGroup);
			Indicators.Add(indicatorDescription);
		}
		/// <summary>
		/// Removes indictor.
		/// </summary>
		/// <param name="indicatorDescription"></param>
		public void RemoveIndicator(IndicatorDescription indicatorDescription)
		{
			if (!cache.ContainsKey(indicatorDescription))
			{
				throw new ArgumentException("IndicatorDescription not exist");
			}

			IndicatorCacheItemsGroup indicatorGroup = cache[indicatorDescription];
			// Pending processes for every symbol are aborted before the group is disposed and the
			// description is dropped from both the cache and Indicators.
			foreach (KeyValuePair<Symbol, IndicatorCalculationCacheItem> keyValuePair in indicatorGroup.IndicatorCache)
			{
				bufferProcessor.AbortPreviousProcess(keyValuePair.Value);
			}
			indicatorGroup.Dispose();
			cache.Remove(indicatorDescription);
			_ = Indicators.Remove(indicatorDescription);
		}
		internal void AddSymbol(Symbol realSymbol)
		{
			// Fake symbols are never tracked, so RecalculateSymbol ignores them too.
			if (realSymbol.State == BusinessObjectState.Fake)
			{
				return;
			}
			if (activeSymbols.Contains(realSymbol))
			{
				return;
			}
			activeSymbols.Add(realSymbol);
			// An item is built for each group, but it is stored, given the template settings and
			// queued only when the group has no item for this symbol yet.
			foreach (KeyValuePair<IndicatorDescription, IndicatorCacheItemsGroup> item in cache)
			{
				IndicatorCalculationCacheItem cacheItem = new IndicatorCalculationCacheItem
				{
					Indicator = Core.Instance.Indicators.CreateIndicator(item.Value.IndicatorDescription.IndicatorInfo),
					IndicatorDescription = item.Value.IndicatorDescription,
					Symbol = realSymbol,
					TimeAggregation = item.Value.TimeAggregation,
				};
				if (!item.Value.IndicatorCache.ContainsKey(realSymbol))
				{
					// Settings come from the group's TemplateIndicator so an item added for a new
					// symbol matches the group's current configuration.
					cacheItem.Indicator.Settings = item.Value.TemplateIndicator.Settings;
					item.Value.IndicatorCache[realSymbol] = cacheItem;
					ProcessCacheItems(cacheItem);
				}
			}
		}
		internal void RecalculateSymbol(Symbol symbol)
		{
			if (symbol.State == BusinessObjectState.Fake)
			{
				return;
			}
			if (!activeSymbols.Contains(symbol))
			{
				return;
			}
			// Only flags the items; the actual reload happens on the next TickAsync.
			foreach (KeyValuePair<IndicatorDescription, IndicatorCacheItemsGroup> item in cache)
			{
				if (item.Value.IndicatorCache.TryGetValue(symbol, out IndicatorCalculationCacheItem ic))
				{
					ic.RequireReloading = true;
				}
			}
		}
		internal void RemoveSymbol(Symbol symbol)
		{
			foreach (KeyValuePair<IndicatorDescription, IndicatorCacheItemsGroup> item in cache)
			{
				// Every group must hold an item for the symbol, otherwise the indexer throws
				// KeyNotFoundException and the symbol stays in activeSymbols.
				bufferProcessor.AbortPreviousProcess(item.Value.IndicatorCache[symbol]);
				item.Value.RemoveSymbol(symbol);
			}
			_ = activeSymbols.Remove(symbol);
		}
		public IndicatorCacheItemsGroup GetIndicatorGroup(IndicatorDescription indicatorDescription)
		{
			return (indicatorDescription == null || !cache.ContainsKey(indicatorDescription)) ? null : cache[indicatorDescription];
		}
		public void CheckSymbols(HashSet<Symbol> symbols)
		{
			try
			{
				// A copy of activeSymbols is filtered so RemoveSymbol can change the list; the
				// empty catch means a failure stops removal and leaves the remaining symbols
				// active.
				List<Symbol> symbolsToRemove = activeSymbols.ToList().FindAll(ins => !symbols.Contains(ins));
				symbolsToRemove.ForEach(s => RemoveSymbol(s));
			}
			catch
			{
			}
		}
		public void Dispose()
		{
			try
			{
				// Keys are copied first because RemoveIndicator removes entries from cache during
				// the loop; any exception silently ends Dispose at that step.
				new List<IndicatorDescription>(cache.Keys).ForEach(i => RemoveIndicator(i));
				bufferProcessor.Stop();
				Clear();
			}
			catch
			{
			}
		}
		public void TickAsync()
		{
			try
			{
				// Each flagged item is pushed once and its flag cleared, so one reload request
				// leads to one push; an exception, including one from a collection changed
				// mid-loop, is logged and the remaining items wait for the next tick.
				foreach (IndicatorCacheItemsGroup groupCacheItems in cache.Values)
				{
					foreach (IndicatorCalculationCacheItem cacheItem in groupCacheItems.IndicatorCache.Values)
					{
						if (cacheItem.RequireReloading)
						{
							bufferProcessor.Push(cacheItem);
							cacheItem.RequireReloading = false;
						}
					}
				}
			}
			catch (Exception e)
			{
				Core.Instance.Loggers.Log(e);
			}
		}
		/// <summary>
		/// Marks the item for loading without pushing it; TickAsync does the push.
		/// </summary>
		private void ProcessCacheItems(IndicatorCalculationCacheItem cacheItem)
		{
			cacheItem.ProcessStatus = IndicatorCalculationCacheItemStatus.WaitingForProcessing;
			cacheItem.RequireReloading = true;
		}
		public void Clear()
		{
			// Groups and Indicators stay, but all per-symbol items, active symbols and pending
			// processes are dropped, so AddSymbol must run again to recreate items.
			activeSymbols.Clear();
			foreach (KeyValuePair<IndicatorDescription, IndicatorCacheItemsGroup> item in cache)
			{
				item.Value.IndicatorCache.Clear();
			}
			bufferProcessor.ClearAll();
		}
		private void IndicatorGroup_OnSettingsChanged(IndicatorCacheItemsGroup indicatorGroup)
		{
			foreach (IndicatorCalculationCacheItem cacheItem in indicatorGroup.IndicatorCache.Values)
			{
				if (!cacheItem.IsEnoughForCalculation)
				{
					ProcessCacheItems(cacheItem);
				}
			}
		}
		/// <summary>
		/// True when any item is in a status other than Processed or WaitingForProcessing, such as
		/// StartLoading, WaitingForBars, PrepareToCalculate or NotAllowedByLicense; an exception
		/// while enumerating yields false.
		/// </summary>
		public bool HavePrepareToCalculate
		{
			get
			{
				try
				{
					foreach (KeyValuePair<IndicatorDescription, IndicatorCacheItemsGroup> k1 in cache)
					{
						foreach (KeyValuePair<Symbol, IndicatorCalculationCacheItem> k2 in k1.Value.IndicatorCache)
						{
							if (k2.Value.ProcessStatus != IndicatorCalculationCacheItemStatus.Processed
								&& k2.Value.ProcessStatus != IndicatorCalculationCacheItemStatus.WaitingForProcessing)
							{
								return true;
							}
						}
					}
				}
				catch
				{

				}
				return false;
			}
		}
	}
}
