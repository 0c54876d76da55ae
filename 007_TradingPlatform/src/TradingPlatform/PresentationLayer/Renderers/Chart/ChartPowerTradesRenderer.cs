using System.Collections.Generic;
using System;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.MVC.Model;
using Rectangle = System.Drawing.Rectangle;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
	/// <summary>
	/// Renderer that draws power trades areas
	/// </summary>
	public partial class ChartPowerTradesRenderer : ChartBaseRenderer, ICurrentSymbol
	{
		/// <summary>
		/// Power trades renderer name
		/// </summary>
		public static readonly string RENDERER_NAME = loc.key("Power trades renderer");

		/// <summary>
		/// One data source per entry of the settings set's ItemsSettings, built once in the
		/// constructor; sources are never added or removed afterwards.
		/// </summary>
		private readonly IList<PowerTradesAreaDataSource> powerTradesAreaDataSources;

		/// <summary>
		/// Gets or sets general power trades settings
		/// </summary>
		public VolumeAnalysisRenderers.PowerTrades.IPowerTradesRendererSettingsSet GeneralSettings { get; private set; }

		/// <summary>
		/// Gets whether any or more of drawing areas is visible
		/// </summary>
		public bool Visible => powerTradesAreaDataSources.Any(x => x.Visible);

		/// <summary>
		/// New area was added to the custom power trades area series event
		/// </summary>
		public event Action<VolumeAnalysisRenderers.PowerTrades.PowerTradesArea> OnNewAreaAdded;
		/// <summary>
		/// Power trades area was selected by mouse on chart
		/// </summary>
		public event Action<DateTime> OnAreaSelected;
		/// <summary>
		/// On any action requested that all areas need to be removed
		/// </summary>
		public event Action<int> OnClearAll;
		/// <summary>
		/// Hover is recomputed on every Draw, so it reflects the last frame drawn; a click acts on
		/// that frame's hovered area.
		/// </summary>
		VolumeAnalysisRenderers.PowerTrades.PowerTradesArea _hoveredArea;
		VolumeAnalysisRenderers.PowerTrades.PowerTradesArea _selectedArea;
		private readonly Chart _chart;
		private Symbol currentSymbol;
		private bool useCustomTickSize;
		private double customTickSize;

		/// <summary>
		/// Current symbol
		/// </summary>
		public Symbol CurrentSymbol
		{
			get { return currentSymbol; }
			set
			{
				currentSymbol = value;
				// Tick size and symbol are pushed to every source, visible or not, so a source
				// made visible later already has current values.
				foreach (var drawing in powerTradesAreaDataSources) drawing.CurrentSymbol = value;
			}
		}

		/// <inheritdoc />
		public bool UseCustomTickSize
		{
			get { return useCustomTickSize; }
			set
			{
				useCustomTickSize = value;
				foreach (var drawing in powerTradesAreaDataSources) drawing.UseCustomTickSize = value;
			}
		}

		/// <inheritdoc />
		public double CustomTickSize
		{
			get { return customTickSize; }
			set
			{
				customTickSize = value;
				foreach (var drawing in powerTradesAreaDataSources) drawing.CustomTickSize = value;
			}
		}

		/// <summary>
		/// Renderer ready flag
		/// </summary>		
		bool IsRendererAlive { get { return Visible && CurrentSymbol != null; } }

		/// <summary>
		/// true if any of areas are loading some data on the server or not;
		/// renderer will not be calculated when this flag is true.
		/// </summary>
		public bool IsLoading => powerTradesAreaDataSources.Any(a => a.IsLoading);

		/// <summary>
		/// Constructor
		/// </summary>
		/// <param name="chart">Chart instance</param>
		public ChartPowerTradesRenderer(Chart chart, VolumeAnalysisRenderers.PowerTrades.IPowerTradesRendererSettingsSet settingsSet)
		{
			// The model subscription made here is removed in Dispose; without that the chart model
			// would keep this renderer alive.
			_chart = chart;
			GeneralSettings = settingsSet;
			_chart.Model.ModelItemChanged += Model_ModelItemChanged;

			powerTradesAreaDataSources = new List<PowerTradesAreaDataSource>();
			foreach (var itemSettings in settingsSet.ItemsSettings)
			{
				var source = new PowerTradesAreaDataSource(chart, itemSettings);
				// Sources call back into this renderer for order-book levels, so the depth request
				// uses GeneralSettings.Level2LevelsCount and CurrentSymbol.
				source.GetLevel2Items = this.GetLevel2Items;
				source.OnNewAreaAdded(RaiseOnNewAreaAdded);
				source.OnClearAll(RaiseOnClearAll);
				source.OnVisibilityChanged(OnVisibilityChanged);

				powerTradesAreaDataSources.Add(source);
			}
		}

		/// <summary>
		/// Change visibility for selected area
		/// </summary>
		/// <param name="index">Selected area index</param>
		public void SetItemVisibility(int index)
		{
			var source = powerTradesAreaDataSources.FirstOrDefault(x => x.Index == index);
			if (source != null)
			{
				var visible = !source.Visible;
				source.Visible = visible;
				// A source that has just become visible is cleared rather than recalculated; a
				// source that has just been hidden triggers a deferred update of the sources still
				// visible.
				if (visible) ClearAllAreas();
				else ReCalculate();
			}
		}

		/// <summary>
		/// Custom Power Trades Renderer can store its settings independently from Chart
		/// </summary>
		public override bool StoreSettingsManually
		{
			get
			{
				return true;
			}
		}

		/// <summary>
		/// Vector-based draw method
		/// </summary>
		/// <param name="gr">Graphic device</param>
		/// <param name="window">Rendering window</param>
		/// <param name="windowsContainer">Windows container</param>
		/// <param name="advParams">Advanced parameters for code feature</param>
		public override void Draw(Graphics gr, ChartWindow window, ChartWindowsContainerBase windowsContainer, object advParams = null)
		{
			if (!IsRendererAlive) return;
			// With no bars on screen there is nothing to position areas against.
			if (_chart.MainCashItemSeries.ChartScreenData.Count == 0) return;
			gr.SetClip(window.ClientRectangle);

			// Among all visible sources, the area with the smallest InternalRadius wins the hover.
			// Only one area stays flagged IsHovered, because the previous candidate is unflagged
			// when a closer one is found.
			float currentMinDistance = float.MaxValue;
			if (_hoveredArea != null)
				_hoveredArea.IsHovered = false;
			_hoveredArea = null;

			PowerTradesAreaDataSource currentSource = null;
			foreach (var dataSource in powerTradesAreaDataSources.Where(x => x.Visible))
			{
				dataSource.Draw(gr, window, out var drawingAreaDataModel);
				if (drawingAreaDataModel != null)
				{
					if (drawingAreaDataModel.InternalRadius < currentMinDistance)
					{
						if (_hoveredArea != null)
							_hoveredArea.IsHovered = false;

						_hoveredArea = drawingAreaDataModel.Area;
						_hoveredArea.IsHovered = true;
						currentSource = dataSource;
						currentMinDistance = drawingAreaDataModel.InternalRadius;
					}
				}
			}
			if (_hoveredArea != null && currentSource != null)
			{
				// The hovered area is drawn a second time, after every source, so it sits on top
				// of the overlapping areas.
				currentSource.Draw(gr, _hoveredArea, window);
			}

			gr.ResetClip();
		}

		public override bool ProcessMouseClick(ChartMouseNativeEventArgs e)
		{
			DateTime selectedAreaTime = new DateTime();

			// Any earlier selection is dropped even when the click hits no area, so clicking empty
			// space deselects.
			if (_selectedArea != null)
				_selectedArea.IsSelected = false;

			if ((_hoveredArea == null))
				return false;

			if (_selectedArea != null)
				_selectedArea.IsSelected = false;

			_selectedArea = _hoveredArea;
			_selectedArea.IsSelected = true;
			// Listeners identify the selected area by its left time only.
			selectedAreaTime = _selectedArea.Data.LeftTime;
			OnAreaSelected?.Invoke(selectedAreaTime);
			return base.ProcessMouseClick(e);
		}

		/// <summary>
		/// Theme change event
		/// </summary>
		/// <param name="applyToTable">Flag to apply theme to table</param>
		public override void ThemeChanged(bool applyToTable)
		{
			base.ThemeChanged(applyToTable);
			foreach (var s in powerTradesAreaDataSources)
			{
				s.OnThemeChanged();
			}
		}

		/// <inheritdoc />
		public override void Dispose()
		{
			foreach (var s in powerTradesAreaDataSources)
			{
				// The visibility handler is detached before disposal so the chart is not notified
				// while sources tear down.
				s.RemoveVisibilityChangedHandler(OnVisibilityChanged);
				s.Dispose();
			}

			GeneralSettings?.Dispose();
			// _chart or its Model may already be gone during shutdown, hence the null checks
			// before unsubscribing.
			if (_chart?.Model != null)
				_chart.Model.ModelItemChanged -= Model_ModelItemChanged;
			
			base.Dispose();
		}

		void RaiseOnNewAreaAdded(VolumeAnalysisRenderers.PowerTrades.PowerTradesArea area)
		{
			OnNewAreaAdded?.Invoke(area);
		}

		void RaiseOnClearAll(int series)
		{
			OnClearAll?.Invoke(series);
		}

		void OnVisibilityChanged()
		{
			_chart.CallOnPowerTradesVisibilityChanged(Visible, false);
		}

		/// <summary>
		/// Clears all rendered power trades areas of the visible sources
		/// </summary>
		internal void ClearAllAreas(bool force = false)
		{
			// The force argument is not used; hidden sources keep their areas.
			foreach (var source in powerTradesAreaDataSources.Where(x => x.Visible))
			{
				source.ClearAllAreas();
			}
		}

		/// <summary>
		/// Recalculates the rendered power trades areas of the visible sources
		/// </summary>
		internal void ReCalculate()
		{
			foreach (var source in powerTradesAreaDataSources.Where(x => x.Visible))
			{
				source.TryDeferredUpdate();
			}
		}

		/// <summary>
		/// Highlight area with passed date and from passed dataSource
		/// </summary>
		/// <param name="dt">Area's date</param>
		/// <param name="index">Datasource's index</param>
		public void HighlightArea(DateTime dt, int index)
		{
			var dataSource = powerTradesAreaDataSources.FirstOrDefault(x => x.Index == index);
			dataSource?.Highlight(dt);
		}

		private void Model_ModelItemChanged(MvcModelItemBase<ModelDataType> item)
		{
			// Other model changes are ignored. A tick size change invalidates the price levels of
			// existing areas, so they are cleared.
			if (item.ItemType == ModelDataType.CustomTickSize)
			{
				UseCustomTickSize = _chart.Model.UseCustomTickSize;
				CustomTickSize = _chart.Model.CustomTickSize;

				if (Visible)
				{
					ClearAllAreas();
				}
			}
		}

		private (Level2Item[], Level2Item[]) GetLevel2Items()
		{
			var parameters = new GetDepthOfMarketParameters()
			{
				GetLevel2ItemsParameters = new GetLevel2ItemsParameters()
				{
					AggregateMethod = AggregateMethod.None,
					LevelsCount = GeneralSettings.Level2LevelsCount,
				},
			};
			// Levels are requested without aggregation, so each returned item is a raw order-book
			// level.
			DepthOfMarketAggregatedCollections coll = CurrentSymbol.DepthOfMarket.GetDepthOfMarketAggregatedCollections(parameters);

			return (coll.Asks, coll.Bids);
		}
	}
}
