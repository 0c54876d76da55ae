/*
 * Keeps drawings for strategies whose name equals TPAStrategy.Name in step with the chart's
 * symbol. The constructor subscribes to strategy creation. When a matching strategy targets the
 * chart's current symbol, a TPAStrategyDataCacheTool is built, positioned and added to
 * chart.Drawings. Subscribed strategies are kept in createdStrategies so that settings changes can
 * add, refresh or remove their tool, and so Dispose can unsubscribe them. When history finishes
 * loading for a different symbol, every TPA tool is removed and rebuilt from all created
 * strategies; the chart property must be set before any event fires.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
	/// <summary>
	/// Base manager whose hooks do nothing, so subclasses override only what they need.
	/// </summary>
	public class DataCacheToolManager : IDisposable
	{
		public virtual void OnLoadHistoryFinish(Chart chart) { }

		public virtual void Dispose() { }
	}

	public class TPADataCacheToolManager : DataCacheToolManager
	{
		/// <summary>
		/// Symbol the tools were last rebuilt for; a repeat history load for the same Symbol
		/// reference is skipped.
		/// </summary>
		private Symbol lastAddedSymbol = null;

		public Chart chart { get; set; }

		private List<Strategy> createdStrategies = new List<Strategy>(); 

		public TPADataCacheToolManager()
		{
			Core.Instance.Strategies.StrategyCreated += Strategies_StrategyCreated;
		}

		private void Strategies_StrategyCreated(Strategy strategy)
		{
			if (IsTPAStrategy(strategy))
			{
				if (IsStrategyConnectedToCurrentSymbol(strategy))
					AddStrategyToChart(strategy);

				// Subscribed even when the strategy is on another symbol, so a later settings
				// change that points it at this chart can add its tool.
				strategy.SettingsChanged += Strategy_SettingsChanged;
				strategy.OnDispose += OnDisposeStrategy;

				createdStrategies.Add(strategy);
			}
		}

		private void OnDisposeStrategy(ExecutionEntity entity)
		{
			Strategy strategy = entity as Strategy;
			if (strategy != null)
			{
				strategy.SettingsChanged -= Strategy_SettingsChanged;
				strategy.OnDispose -= OnDisposeStrategy;

				createdStrategies.Remove(strategy);
			}
		}

		/// <summary>
		/// Picks one of three cases: the strategy has left this symbol, so its tool is removed; it
		/// already has a tool, so its points get current prices and the chart redraws; otherwise a
		/// new tool is added.
		/// </summary>
		private void Strategy_SettingsChanged(Strategy strategy)
		{
			if (!IsStrategyConnectedToCurrentSymbol(strategy))
			{
				DataCacheTool tool = FindToolByStrategy(strategy);
				if (tool != null)
				{
					// The flag is cleared before Remove, the same order OnLoadHistoryFinish uses
					// when it strips tools.
					TPAStrategyDataCacheTool tpaTool = tool as TPAStrategyDataCacheTool;
					if (tpaTool != null)
						tpaTool.RemoveStrategyOnToolRemoving = false;

					chart.Drawings.Remove(tool);
				}
				return;
			}

			DataCacheTool createdTool = FindToolByStrategy(strategy);
			if (createdTool != null)
			{
				TPAStrategyDataCacheTool tpaTool = createdTool as TPAStrategyDataCacheTool;
				if (tpaTool != null)
					tpaTool.ApplyCurrentPricesToPoints();

				chart.RedrawBuffer();
				return;
			}

			AddStrategyToChart(strategy);
		}

		/// <summary>
		/// Searches committed drawings first, then the tool currently being drawn through
		/// NewToolStrategy; returns null when neither belongs to the strategy.
		/// </summary>
		private DataCacheTool FindToolByStrategy(Strategy strategy) => chart.Drawings.GetAll(null).Where(x => x is TPAStrategyDataCacheTool).Cast<TPAStrategyDataCacheTool>().FirstOrDefault(x => x.tpaStrategy == strategy) ??
				(chart.NewToolStrategy != null && chart.NewToolStrategy.CurrentTool is TPAStrategyDataCacheTool newTpaTool && newTpaTool.tpaStrategy == strategy
					? newTpaTool
					: null);

		public override void Dispose()
		{
			foreach (Strategy s in createdStrategies)
			{
				s.SettingsChanged -= Strategy_SettingsChanged;
				s.OnDispose -= OnDisposeStrategy;
			}
			Core.Instance.Strategies.StrategyCreated -= Strategies_StrategyCreated;
		}

		/// <summary>
		/// Does nothing without a main cash item, or when the symbol has not changed since the last
		/// rebuild.
		/// </summary>
		public override void OnLoadHistoryFinish(Chart chart)
		{
			if (chart.MainCashItemSeries == null || chart.MainCashItemSeries.CashItem == null)
				return;

			if (lastAddedSymbol == chart.Model.Symbol)
				return;

			// ToList takes a copy so the loop does not enumerate the drawings while removing from
			// them.
			foreach (TPAStrategyDataCacheTool tpaTool in chart.Drawings.GetAll(null).Where(x => x is TPAStrategyDataCacheTool).Cast<TPAStrategyDataCacheTool>().ToList())
			{
				tpaTool.RemoveStrategyOnToolRemoving = false;
				chart.Drawings.Remove(tpaTool);
			}

			foreach (Strategy s in Core.Instance.Strategies.Created)
			{
				if (IsTPAStrategy(s))
				{
					if (IsStrategyConnectedToCurrentSymbol(s))
						AddStrategyToChart(s);

					// Guards against a second subscription for strategies already picked up by
					// Strategies_StrategyCreated.
					if (!createdStrategies.Contains(s))
					{
						s.SettingsChanged += Strategy_SettingsChanged;
						s.OnDispose += OnDisposeStrategy;

						createdStrategies.Add(s);
					}
				}
			}


			// Recorded only after the rebuild completes, so a load that throws earlier is retried
			// on the next one.
			lastAddedSymbol = chart.Model.Symbol;
		}

		private void AddStrategyToChart(Strategy strategy)
		{
			TPAStrategyDataCacheTool tpaTool = new TPAStrategyDataCacheTool(strategy);
			tpaTool.Symbol = chart.Model.Symbol;
			// A saved default drawing template, when one exists, replaces the new tool's settings.
			IList<SettingItem> defaultSettings = Application.Instance.Settings.GetDefaultSettings(TemplateType.Drawing, tpaTool.Name);
			if (defaultSettings != null)
				tpaTool.Settings = defaultSettings;

			InitializeDefaultPosition(tpaTool, chart);

			chart.Drawings.Add(tpaTool);
		}

		/// <summary>
		/// Acts only when StrategyPosition is a double equal to 0. Point 0 goes to the first bar's
		/// TicksLeft, and points 1 to 3 go 80 screen pixels to its right. For example, if the first
		/// bar is at screen x 100, the other points get the data X for screen x 180.
		/// </summary>
		public static void InitializeDefaultPosition(TPAStrategyDataCacheTool tpaTool, Chart chart)
		{
			if (tpaTool.tpaStrategy.Settings.GetItemByName(TPAStrategy.Inputs.StrategyPosition.Get()) is SettingItemDouble strategyPosition && (double)strategyPosition.Value == 0d)
			{
				// Needs history to hold at least one bar; positioning is skipped until it does.
				if (chart.MainCashItemSeries?.CashItem?.historicalData == null || chart.MainCashItemSeries.CashItem.historicalData.Count == 0)
					return;
				var firstItem = chart.MainCashItemSeries.CashItem.historicalData[0, SeekOriginHistory.Begin];
				if (firstItem == null)
					return;
				long firstX = firstItem.TicksLeft;
				long secondX = (long)chart.MainWindow.PointsConverter.GetDataX(chart.MainWindow.PointsConverter.GetScreenX(firstX) + 80);

				tpaTool.Points[0][0] = firstX;
				tpaTool.Points[1][0] = secondX;
				tpaTool.Points[2][0] = secondX;
				tpaTool.Points[3][0] = secondX;
			}
		}

		private bool IsTPAStrategy(Strategy strategy) => strategy.Name == TPAStrategy.Name.Get();

		/// <summary>
		/// Matches by Name and ConnectionId rather than by reference, and returns false when the
		/// Symbol setting is missing or holds no Symbol.
		/// </summary>
		private bool IsStrategyConnectedToCurrentSymbol(Strategy strategy)
		{
			if (strategy.Settings.GetItemByName(TPAStrategy.Inputs.Symbol.Get()) is SettingItemSymbol symbolSetting)
			{
				if (symbolSetting.Value is Symbol strategySymbol)
				{
					return strategySymbol != null
						 && (strategySymbol.Name == chart.Model.Symbol.Name && strategySymbol.ConnectionId == chart.Model.Symbol.ConnectionId);
				}
			}

			return false;
		}
	}
}
