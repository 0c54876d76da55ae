/*
 * Resolves a parent symbol identifier to the child symbol it is copied to, using local maps first
 * and a parent mapper last. Maps are indexed twice: by the parent symbol's own complex id, and by
 * the complex id of its trading symbol, so a lookup succeeds with either form. SetSymbolsMap, the
 * Settings setter and UpdateMaps each rebuild the second index from the first, which keeps the two
 * in step.
 */
namespace LocalCopyTradingPanel.BusinessLayer.SymbolsMapping
{
	using System;
	using System.Collections.Generic;
	using System.Linq;
	using Misc;
	using Models;
	using TradingPlatform.BusinessLayer;
	using TradingPlatform.BusinessLayer.Integration;
	using TradingPlatform.BusinessLayer.Integration.Extensions;

	public class CopyTradingSymbolsMapper : ICopyTradingSymbolsMapper, ICustomizable, ICloneable
	{
		private readonly ICopyTradingSymbolsMapper? parentSymbolsMapper;

		private readonly IDictionary<SymbolComplexIdentifier, LocalCopySymbolMap> originMapsCache;

		/// <summary>
		/// Derived index rebuilt by UpdateTradingSymbolMapsCache. If two maps share a trading
		/// symbol, the one enumerated last overwrites the other.
		/// </summary>
		private readonly IDictionary<SymbolComplexIdentifier, LocalCopySymbolMap> tradingSymbolMapsCache;

		public LocalCopySymbolMap[] Maps => this.originMapsCache.Values.ToArray();

		public CopyTradingSymbolsMapper(ICopyTradingSymbolsMapper parentSymbolsMapper)
		{
			this.parentSymbolsMapper = parentSymbolsMapper;

			this.originMapsCache = new Dictionary<SymbolComplexIdentifier, LocalCopySymbolMap>();
			this.tradingSymbolMapsCache = new Dictionary<SymbolComplexIdentifier, LocalCopySymbolMap>();
		}

		public void SetSymbolsMap(IDictionary<SymbolComplexIdentifier, LocalCopySymbolMap> map)
		{
			this.originMapsCache.Clear();

			foreach (var pair in map)
			{
				this.originMapsCache[pair.Key] = pair.Value;
			}

			this.UpdateTradingSymbolMapsCache();
		}

		/// <summary>
		/// A disabled map does not end the search: the trading index and then the parent mapper are
		/// still tried. False comes back only when no level has an enabled match.
		/// </summary>
		public bool TryGetMappedSymbol(SymbolComplexIdentifier parentSymbolId, out Symbol? symbol)
		{
			symbol = null;

			if (this.originMapsCache.TryGetValue(parentSymbolId, out var map) && map.Enabled)
			{
				symbol = Core.Instance.GetSymbol(map.ChildSymbol.CreateInfo());

				return true;
			}

			if (this.tradingSymbolMapsCache.TryGetValue(parentSymbolId, out map) && map.Enabled)
			{
				symbol = Core.Instance.GetSymbol(map.ChildSymbol.CreateInfo());

				return true;
			}

			if (this.parentSymbolsMapper == null)
			{
				return false;
			}

			return this.parentSymbolsMapper.TryGetMappedSymbol(parentSymbolId, out symbol);
		}

		public void UpdateMaps()
		{
			foreach (var map in this.Maps)
			{
				map.UpdateSymbols();
			}

			this.UpdateTradingSymbolMapsCache();
		}

		public IList<SettingItem> Settings
		{
			get => this.Maps.Select(m => new SettingItemGroup("localCopySymbolMap", m.Settings)).Cast<SettingItem>().ToList();
			// Adds to the maps already held instead of replacing them. Groups with another name
			// and maps without a parent symbol are skipped, and a parent id already present makes
			// Dictionary.Add throw.
			set
			{
				foreach (var group in value.OfType<SettingItemGroup>())
				{
					if (group.Name != "localCopySymbolMap")
					{
						continue;
					}

					var map = new LocalCopySymbolMap
					{
						Settings = group.GetValue<IList<SettingItem>>()
					};

					if (map.ParentSymbol != null)
					{
						this.originMapsCache.Add(map.ParentSymbol.ComplexId, map);
					}
				}

				this.UpdateTradingSymbolMapsCache();
			}
		}

		private void UpdateTradingSymbolMapsCache()
		{
			this.tradingSymbolMapsCache.Clear();

			foreach (var map in this.Maps)
			{
				var symbolId = (map.ParentSymbol!.GetTradingSymbol() ?? map.ParentSymbol).ComplexId;

				this.tradingSymbolMapsCache[symbolId] = map;
			}
		}

		#region ICloneable

		/// <summary>
		/// When the parent mapper does not implement ICloneable, the clone is built with no parent
		/// and resolves only through the copied maps.
		/// </summary>
		private CopyTradingSymbolsMapper(CopyTradingSymbolsMapper origin)
			: this((origin.parentSymbolsMapper as ICloneable)?.Clone() as ICopyTradingSymbolsMapper)
		{
			this.SetSymbolsMap(origin.originMapsCache);
		}

		public object Clone() => new CopyTradingSymbolsMapper(this);

		#endregion
	}
}
