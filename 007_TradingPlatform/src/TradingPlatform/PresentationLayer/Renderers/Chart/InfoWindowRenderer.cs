/*
 * Draws a chart info panel that lists per-bar values such as prices, volumes, trade counts and
 * VWAPs for the bar under the mouse, or for the last bar once the mouse has left the chart. On
 * each draw the renderer picks an item list from the chart's aggregation and history type, gives
 * every item in it an InfoWindowData with the bar index, and passes the list to the template
 * chosen by the docking mode. A second renderer, chosen by the display variant, tracks mouse state
 * and computes where the panel moves. Mouse handlers let the user drag the panel by its bounds
 * with the left button. The Settings property saves and restores docking, position, per-item order
 * and visibility, display options, font and colors as one named group.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Chart.InfoWindow;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General.InfoWindow;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.BusinessLayer.Chart;
using System.Linq;
using InfoWindowCore;
using InfoWindowItems;
using TradingPlatform.PresentationLayer.Renderers.Chart.Extensions;
using System.Xml.Serialization;
using g;

namespace TradingPlatform.PresentationLayer.Renderers.Chart;

public class InfoWindowRenderer : ChartBaseRenderer, ICurrentAccount, ICurrentSymbol, ILifeless
{
	#region Fields
	/// <summary>
	/// Maps each chart kind to the items it shows, in order. The lists share item instances with
	/// allItems, so changing an item's SortIndex or Visible reaches every list that holds it.
	/// </summary>
	internal Dictionary<InfoWindowShowingType, List<InfoWindowItem>> itemsByShowingType;
	private bool abbreviateVolume;
	private Account currentAccount;
	private DisplayVariants displayVariant = DisplayVariants.SeparateWindow;
	/// <summary>
	/// Chosen through the Docked setter, which also switches currentTemplate: Top selects
	/// topTemplate, Bottom selects bottomTemplate and None selects changesDaySummaryTemplate.
	/// </summary>
	private InfoWindowDockingType docked;
	/// <summary>
	/// TryUpdateData recomputes this on every draw and it keys itemsByShowingType, so OpenSettings
	/// hands over the list of the chart kind that was drawn last.
	/// </summary>
	private InfoWindowShowingType showingType = InfoWindowShowingType.None;
	/// <summary>
	/// Holds every item created in InitializeItems, including items that a given chart kind does
	/// not show; used for localization, settings and visual priority lookups.
	/// </summary>
	internal List<InfoWindowItem> allItems;
	protected readonly Chart Chart;
	private ChartWindow chartWindow;
	/// <summary>
	/// Becomes BUSY when the left button is pressed inside the panel bounds and returns to IDLE on
	/// the next left release; while it is BUSY, mouse moves reposition the panel.
	/// </summary>
	private MOUSE_STATE mouseState;
	private global::ChartInfo.ItemRightComponent topTemplate;
	private global::ChartInfo.ItemLeftComponent bottomTemplate;
	private global::ChartInfo.ItemBarComponent changesDaySummaryTemplate;
	/// <summary>
	/// The template that is drawn and hit-tested; its Bounds are the panel rectangle that
	/// LastBounds returns and that the settings store.
	/// </summary>
	private global::ChartInfo.Base.IInfoComponent currentTemplate;
	private TemplateRenderer templateRenderer;
	private ShortTemplate shortTemplate;
	/// <summary>
	/// Set to templateRenderer for a separate window and to shortTemplate when attached to the
	/// cursor; it holds the mouse position and the hover and leave flags, and it computes new
	/// bounds.
	/// </summary>
	private InfoWindowTemplateRenderer currentRenderer;
	/// <summary>
	/// When true, GetViewProperties gives VolumeItem a replacement label instead of its long label.
	/// </summary>
	private bool replaceVolumeLabel;
	private bool shortMode;
	private bool hideNAValues;
	private bool showWhenBarHovered;
	private System.Drawing.Font mainFont;
	private Color labelColor;
	private Color valueColor;
	private Color backColor;
	private bool isAlive = true;
	private Symbol currentSymbol;
	#endregion

	#region Constructor
	public InfoWindowRenderer(Chart chart, ChartWindow window)
	{
		Chart = chart;
		chartWindow = window;

		topTemplate = new global::ChartInfo.ItemRightComponent();
		bottomTemplate = new global::ChartInfo.ItemLeftComponent();
		changesDaySummaryTemplate = new global::ChartInfo.ItemBarComponent();

		// Assigned directly so that a template is set even if the Docked setter below returns
		// early because the value is unchanged.
		currentTemplate = topTemplate;
		templateRenderer = new TemplateRenderer(window);
		shortTemplate = new ShortTemplate(window);
		currentRenderer = templateRenderer;

		// These setters push their values into all three templates and request a redraw, so Chart
		// and the templates must already be assigned above.
		Docked = InfoWindowDockingType.Top;
		ShortMode = true;
		HideNAValues = true;
		ShowWhenBarHovered = false;
		InitializeItems();

		// Only a starting value; TryUpdateData overwrites it on every draw.
		showingType = InfoWindowShowingType.IntradayAbsoluteChart;
	}
	#endregion

	#region Properties

	/// <summary>
	/// The flag reaches the items through InfoWindowData.IsAbbreviate on the next draw; the top and
	/// bottom template caches are cleared first and a redraw is requested.
	/// </summary>
	public bool AbbreviateVolume
	{
		get => abbreviateVolume;
		set
		{
			abbreviateVolume = value;
			ClearCache();
			Chart.RedrawBuffer();
		}
	}

	/// <summary>
	/// Only clears the template caches; unlike the display setters, this one requests no redraw.
	/// </summary>
	public Account CurrentAccount
	{
		get
		{
			return currentAccount;
		}
		set
		{
			currentAccount = value;
			ClearCache();
		}
	}

	/// <summary>
	/// Disabled leaves currentRenderer unchanged but makes Visible return false, so Draw, the
	/// context menu and the cursor logic all skip the panel.
	/// </summary>
	public DisplayVariants DisplayVariants
	{
		get => displayVariant;
		set
		{
			displayVariant = value;
			switch (value)
			{
				case DisplayVariants.SeparateWindow:
					currentRenderer = templateRenderer;
					break;
				case DisplayVariants.AttachedToCursor:
					currentRenderer = shortTemplate;
					break;
			}
		}
	}

	/// <summary>
	/// The early return skips the template switch when the value is unchanged; any value outside
	/// the three cases keeps the current template.
	/// </summary>
	public InfoWindowDockingType Docked
	{
		get => docked;
		set
		{
			if (docked == value)
				return;

			docked = value;

			switch (value)
			{
				case InfoWindowDockingType.Top:
					currentTemplate = topTemplate;
					break;
				case InfoWindowDockingType.Bottom:
					currentTemplate = bottomTemplate;
					break;
				case InfoWindowDockingType.None:
					currentTemplate = changesDaySummaryTemplate;
					break;
			}
		}
	}

	public Rectangle LastBounds
	{
		get => currentTemplate.Bounds;
	}
	public bool IsMouseIn
	{
		get => currentRenderer.IsMouseIn;
		set => currentRenderer.IsMouseIn = value;
	}


	/// <summary>
	/// base.Visible alone is not enough, because a Disabled display variant hides the panel even
	/// when the base flag is true.
	/// </summary>
	public override bool Visible
	{
		get
		{
			return base.Visible && DisplayVariants != DisplayVariants.Disabled;
		}
		set
		{
			base.Visible = value;
		}
	}

	/// <summary>
	/// Copied to all three templates so that switching the docking keeps the same mode;
	/// HideNAValues below follows the same pattern.
	/// </summary>
	public bool ShortMode
	{
		get => shortMode;
		set
		{
			shortMode = value;
			topTemplate.ShortMode = value;
			bottomTemplate.ShortMode = value;
			changesDaySummaryTemplate.ShortMode = value;
			Chart.RedrawBuffer();
		}
	}

	public bool HideNAValues
	{
		get => hideNAValues;
		set
		{
			hideNAValues = value;
			topTemplate.HideNAValues = value;
			bottomTemplate.HideNAValues = value;
			changesDaySummaryTemplate.HideNAValues = value;
			Chart.RedrawBuffer();
		}
	}

	/// <summary>
	/// When true, CanDraw lets the panel draw only while the mouse Y lies within the high-low range
	/// of the hovered bar.
	/// </summary>
	public bool ShowWhenBarHovered
	{
		get => showWhenBarHovered;
		set
		{
			showWhenBarHovered = value;
			Chart.RedrawBuffer();
		}
	}

	/// <summary>
	/// A single font serves as both the label font and the value font on every template.
	/// </summary>
	public System.Drawing.Font MainFont
	{
		get => mainFont;
		set
		{
			mainFont = value;
			topTemplate.LabelFont = topTemplate.ValueFont = value;
			bottomTemplate.LabelFont = bottomTemplate.ValueFont = value;
			changesDaySummaryTemplate.LabelFont = changesDaySummaryTemplate.ValueFont = value;
			Chart.RedrawBuffer();
		}
	}

	public Color LabelColor
	{
		get => labelColor;
		set
		{
			labelColor = value;
			topTemplate.LabelColor = value;
			bottomTemplate.LabelColor = value;
			changesDaySummaryTemplate.LabelColor = value;
			Chart.RedrawBuffer();
		}
	}

	public Color ValueColor
	{
		get => valueColor;
		set
		{
			valueColor = value;
			topTemplate.ValueColor = value;
			bottomTemplate.ValueColor = value;
			changesDaySummaryTemplate.ValueColor = value;
			Chart.RedrawBuffer();
		}
	}

	public Color BackColor
	{
		get => backColor;
		set
		{
			backColor = value;
			topTemplate.BackColor = value;
			bottomTemplate.BackColor = value;
			changesDaySummaryTemplate.BackColor = value;
			Chart.RedrawBuffer();
		}
	}
	#endregion

	#region Methods

	#region Initialize

	/// <summary>
	/// Each item is created once, and its SortIndex sets the default order that SortItems applies.
	/// No sort runs here, so each list starts in the order it is written below.
	/// </summary>
	protected virtual void InitializeItems()
	{
		var openPriceItem = new OpenPriceItem(Chart) { SortIndex = 0 };
		var closePriceItem = new ClosePriceItem(Chart) { SortIndex = 1 };
		var volumeItem = new TotalVolumeItem(Chart) { SortIndex = 2 };
		var bidVolumeItem = new BidVolumeItem(Chart) { SortIndex = 3 };
		var askVolumeItem = new AskVolumeItem(Chart) { SortIndex = 4 };
		var deltaItem = new DeltaItem(Chart) { SortIndex = 5 };
		var cvdItemItem = new CvdItem(Chart) { SortIndex = 6 };
		var volumeItemItem = new VolumeItem(Chart) { SortIndex = 7 };
		var obv = new ObvItem(Chart) { SortIndex = 8 };
		var openInterest = new OpenInterestItem(Chart) { SortIndex = 9 };
		var dailyChange = new DailyChangeItem(Chart) { SortIndex = 10 };
		var dailyChangePercent = new DailyChangePercentItem(Chart) { SortIndex = 11 };
		var spreadItem = new SpreadItem(Chart) { SortIndex = 12 };
		var avgBidPriceItem = new AvgBidPriceItem(Chart) { SortIndex = 13 };
		var avgAskPriceItem = new AvgAskPriceItem(Chart) { SortIndex = 14 };
		var bidTradesCountItem = new BidTradesCountItem(Chart) { SortIndex = 15 };
		var askTradesCountItem = new AskTradesCountItem(Chart) { SortIndex = 16 };
		var totalTradesCountItem = new TotalTradesCountItem(Chart) { SortIndex = 17 };
		var dayHighItem = new DayHighItem(Chart) { SortIndex = 18 };
		var dayLowItem = new DayLowItem(Chart) { SortIndex = 19 };
		var dayOpenItem = new DayOpenItem(Chart) { SortIndex = 20 };
		var dayVolumeItem = new DayVolumeItem(Chart) { SortIndex = 21 };

		// Each VWAP item is bound to one of the five VWAP renderers of the chart's volume analysis
		// set; the two extra arguments are passed through as they are.
		var vwap1Item = new VwapItem(Chart, Chart.VolumeAnalysisRenderersSet.VwapRenderer1, qf.냡낺(), qf.냡낚()) { SortIndex = 21 };
		var vwap2Item = new VwapItem(Chart, Chart.VolumeAnalysisRenderersSet.VwapRenderer2, qf.냡냸(), qf.냡낸()) { SortIndex = 22 };
		var vwap3Item = new VwapItem(Chart, Chart.VolumeAnalysisRenderersSet.VwapRenderer3, qf.냡낦(), qf.냡낽()) { SortIndex = 23 };
		var vwap4Item = new VwapItem(Chart, Chart.VolumeAnalysisRenderersSet.VwapRenderer4, qf.냡냵(), qf.냡냚()) { SortIndex = 24 };
		var vwap5Item = new VwapItem(Chart, Chart.VolumeAnalysisRenderersSet.VwapRenderer5, qf.냡냇(), qf.냡넁()) { SortIndex = 25 };
		allItems = new List<InfoWindowItem>() {
			openPriceItem, closePriceItem, volumeItem, bidVolumeItem, askVolumeItem, deltaItem, cvdItemItem, volumeItemItem, obv, openInterest, dailyChange, dailyChangePercent,
			spreadItem, avgBidPriceItem, avgAskPriceItem,
			bidTradesCountItem, askTradesCountItem, totalTradesCountItem,
			dayHighItem, dayLowItem, dayOpenItem, dayVolumeItem, vwap1Item, vwap2Item, vwap3Item, vwap4Item, vwap5Item};
		// The tick list includes the ask and total trade count items, which GetViewProperties
		// leaves out of the visibility checkboxes.
		itemsByShowingType = new Dictionary<InfoWindowShowingType, List<InfoWindowItem>>
		{
			{ InfoWindowShowingType.IntradayAbsoluteChart, new List<InfoWindowItem>() { openPriceItem, closePriceItem, volumeItem, bidVolumeItem, askVolumeItem, deltaItem, cvdItemItem, volumeItemItem, obv, openInterest, dailyChange, dailyChangePercent,
			 spreadItem, avgBidPriceItem, avgAskPriceItem,
			bidTradesCountItem,
			dayHighItem, dayLowItem, dayOpenItem, dayVolumeItem, vwap1Item, vwap2Item, vwap3Item, vwap4Item, vwap5Item} },
			{ InfoWindowShowingType.TicksAbsoluteChart, new List<InfoWindowItem>() { openPriceItem, closePriceItem, volumeItem, bidVolumeItem, askTradesCountItem, totalTradesCountItem} },
			{ InfoWindowShowingType.LastChart, new List<InfoWindowItem>() { openPriceItem, closePriceItem, volumeItem, bidVolumeItem,
			dayHighItem, dayLowItem, dayOpenItem, dayVolumeItem} }
		};
	}

	#endregion

	#region Draw

	/// <summary>
	/// Steps run in order: return when hidden or disabled, apply the hover rule in CanDraw, refresh
	/// item values in TryUpdateData, then draw the template and the base. Any exception is logged
	/// and swallowed so that one failed frame does not break chart painting. The finally block
	/// restores the caller's smoothing mode on every path, including the early returns.
	/// </summary>
	public override void Draw(Graphics gr, ChartWindow window, ChartWindowsContainerBase windowsContainer, object advParams = null)
	{
		var smooth = gr.SmoothingMode;
		gr.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality;

		try
		{
			if (window == null || DisplayVariants == DisplayVariants.Disabled || !Visible)
				return;

			if (!CanDraw(advParams))
				return;

			if (!TryUpdateData(advParams))
				return;
			
			// TryUpdateData has just set showingType to one of the three keys in the dictionary,
			// so this lookup finds a list.
			currentTemplate.Draw(gr, window, itemsByShowingType[showingType]);
			
			base.Draw(gr, window, windowsContainer, advParams);

			gr.SmoothingMode = smooth;
		}
		catch (Exception ex)
		{
			Core.Instance.Loggers.Log(ex);
		}
		finally
		{
			gr.SmoothingMode = smooth;
		}
	}
	#endregion  

	#region Mouse Evetns

	/// <summary>
	/// Hover and the mouse position are updated on every move, even when no drag is under way.
	/// During a drag the event is consumed and a redraw is requested; otherwise the base decides
	/// the result.
	/// </summary>
	public override bool ProcessMouseMove(ChartMouseNativeEventArgs e)
	{
		if (!Visible || !Chart.HasCorrectData)
			return false;

		currentTemplate.Hover = currentTemplate.Bounds.Contains(e.Location);
		currentRenderer.CurrentMousePosition = e.Location;

		var result = false;

		if (mouseState == MOUSE_STATE.BUSY)
		{
			UpdateLocation();
			result = true;
			e.NeedRedraw = true;
		}

		// In cursor mode the panel follows the mouse on every move, not only while dragging.
		if (displayVariant == DisplayVariants.AttachedToCursor)
			UpdateLocation();

		// GetBarIndex and CanDraw read LastMouseMove at draw time, so this position chooses the
		// bar whose values are shown.
		currentRenderer.LastMouseMove = e.Location;
		// Leaving the window during a drag marks the mouse as outside the chart, which makes
		// GetBarIndex fall back to the last bar.
		if (!chartWindow.ClientRectangle.Contains(e.Location) && mouseState == MOUSE_STATE.BUSY)
			ProcessMouseLeave(null);
		else
		{
			currentRenderer.IsMouseLeaveChart = false;
			currentRenderer.IsMouseIn = currentTemplate.Bounds.Contains(e.Location);
		}

		return result ? result : base.ProcessMouseMove(e);
	}

	/// <summary>
	/// Clearing IsMouseIn also hides the panel's context menu until the mouse is inside the bounds
	/// again.
	/// </summary>
	public override void ProcessMouseLeave(NativeMouseEventArgs e)
	{
		currentRenderer.IsMouseLeaveChart = true;
		currentRenderer.IsMouseIn = false;
	}

	/// <summary>
	/// Every left press resets the drag state. A drag starts only if the renderer already saw the
	/// mouse inside the panel and the press itself falls inside the bounds; mouse capture keeps
	/// move events coming when the pointer leaves the window.
	/// </summary>
	public override bool ProcessMouseDown(ChartMouseNativeEventArgs e)
	{
		if (e.Button != NativeMouseButtons.Left || !Visible)
			return base.ProcessMouseDown(e);

		mouseState = MOUSE_STATE.IDLE;
		if (currentRenderer.IsMouseIn)
		{
			if (currentTemplate.Bounds.Contains(e.Location))
			{
				currentRenderer.LastMouseMove = e.Location;
				mouseState = MOUSE_STATE.BUSY;
				e.NeedMouseCapture = true;
				return true;
			}
		}

		return base.ProcessMouseDown(e);
	}

	/// <summary>
	/// A left release ends any drag, and the event still goes on to the base.
	/// </summary>
	public override bool ProcessMouseUp(ChartMouseNativeEventArgs e)
	{
		if (e.Button != NativeMouseButtons.Left || !Visible)
			return base.ProcessMouseUp(e);

		mouseState = MOUSE_STATE.IDLE;

		return base.ProcessMouseUp(e);
	}

	/// <summary>
	/// Double-clicks on the panel are consumed so that they do not reach the chart.
	/// </summary>
	public override bool ProcessMouseDoubleClick(ChartMouseNativeEventArgs e)
	{
		if (currentTemplate.Bounds.Contains(e.Location))
			return true;

		return base.ProcessMouseDoubleClick(e);
	}

	/// <summary>
	/// The templates are reinitialized first, so the theme font and colors set afterwards land on
	/// fresh templates; each of those setters requests a redraw.
	/// </summary>
	public override void ThemeChanged(bool applyToTable)
	{
		base.ThemeChanged(applyToTable);

		topTemplate?.Init();
		bottomTemplate?.Init();
		changesDaySummaryTemplate?.Init();

		MainFont = Resources.Fonts.InfoWindowDefault;

		LabelColor = Application.Instance.Themes.SelectedTheme.SecondaryTextColor;
		ValueColor = Application.Instance.Themes.SelectedTheme.AccentTextColor;
		BackColor = Color.FromArgb(200, Application.Instance.Themes.SelectedTheme.SecondaryBackColor);
	}

	/// <summary>
	/// Marks the renderer as no longer alive before the base cleanup runs.
	/// </summary>
	public override void Dispose()
	{
		IsAlive = false;
		base.Dispose();
	}

	/// <summary>
	/// Returns false, and so skips drawing, when the main series is not a cash item series, the
	/// symbol is missing or fake, or the chosen list is empty. Tick aggregation selects LastChart
	/// for trade-based history and TicksAbsoluteChart otherwise; any other aggregation selects the
	/// intraday list. Items are updated before the index check, so they also receive out-of-range
	/// indices. With 100 bars, an index of -1 or 100 fails the check and the panel is not drawn.
	/// </summary>
	protected virtual bool TryUpdateData(object obj)
	{
		// The draw parameters must be a ChartRendererDrawingAdvancedParams; a null or any other
		// object throws here, and Draw logs the exception.
		var advParams = (ChartRendererDrawingAdvancedParams)obj;

		if (!(advParams.MainPriceRenderer.Series is ChartCashItemSeries cashItemSeries))
			return false;

		if (advParams.Symbol == null || advParams.Symbol.State == BusinessObjectState.Fake)
			return false;

		if (Chart.Model.Aggregation is HistoryAggregationTick)
		{
			// Trade-based history means either an explicit ByTrades history type on the chart, or
			// the Default type combined with a symbol whose history is Last.
			var isTicksLastPrice = Chart.ChartHistoryType == ChartHistoryType.ByTrades || (Chart.ChartHistoryType == ChartHistoryType.Default && advParams.Symbol.HistoryType == HistoryType.Last);
			showingType = isTicksLastPrice ? InfoWindowShowingType.LastChart : InfoWindowShowingType.TicksAbsoluteChart;
		}
		else
			showingType = InfoWindowShowingType.IntradayAbsoluteChart;

		var items = itemsByShowingType[showingType];
		if (!items.Any())
			return false;

		var infoWindowData = GetInfoWindowData(cashItemSeries);

		foreach (var item in items)
			item.UpdateValue(infoWindowData);

		return ValidateDataBarIndex(infoWindowData.BarIndex, cashItemSeries.Count);
	}

	/// <summary>
	/// The valid range runs from 0 to count minus one, so with 50 bars the indices 0 through 49
	/// pass.
	/// </summary>
	protected virtual bool ValidateDataBarIndex(int dataBarIndex, int cashItemSeriesCount)
	{
		return dataBarIndex >= 0 && dataBarIndex < cashItemSeriesCount;
	}

	protected virtual InfoWindowData GetInfoWindowData(ChartCashItemSeries cashItemSeries)
	{
		var barIndex = GetBarIndex(cashItemSeries);

		return new InfoWindowData()
		{
			BarIndex = barIndex,
			IsAbbreviate = AbbreviateVolume,
		};
	}

	/// <summary>
	/// After the mouse leaves the chart the last bar, Count - 1, is used; otherwise it is the bar
	/// under the last mouse X. When the mouse is not over this chart and a synchronized crosshair
	/// is applied to it, the crosshair time overrides both. The result is truncated to int.
	/// </summary>
	protected int GetBarIndex(ChartCashItemSeries cashItemSeries)
	{
		var barIndex = currentRenderer.IsMouseLeaveChart ? cashItemSeries.Count - 1 : chartWindow.PointsConverter.GetBarIndexByScreenX(currentRenderer.LastMouseMove.X);

		if (!Chart.MouseIn && ChartCrossHairSynchronizer.Instance.IsAppliedToChart(Chart, out bool isItOnCurrentChart, out bool isItUnderMouse) && isItOnCurrentChart)
			barIndex = chartWindow.PointsConverter.GetBarIndex(ChartCrossHairSynchronizer.Instance.Time);

		return (int)barIndex;
	}

	/// <summary>
	/// Without the hover option the panel always draws. With it, the bar under the mouse must exist
	/// and the mouse Y must lie between the screen Y of the high and of the low, which requires the
	/// high's Y to be the smaller. For example, a high at y=120 and a low at y=180 accept a mouse
	/// at y=150 but reject y=100 and y=200.
	/// </summary>
	protected virtual bool CanDraw(object obj)
	{
		if (!ShowWhenBarHovered)
			return true;

		var advParams = (ChartRendererDrawingAdvancedParams)obj;

		if (!(advParams.MainPriceRenderer.Series is ChartCashItemSeries cashItemSeries))
			return false;

		var index = GetBarIndex(cashItemSeries);
		if (index < 0 || index >= cashItemSeries.Count)
			return false;

		var high = cashItemSeries.GetValue(index, PlotIndicies.PRICE);
		var low = cashItemSeries.GetValue(index, PlotIndicies.PRICE_LOW);

		var y1 = (int)chartWindow.PointsConverter.GetScreenY(high);
		var y2 = (int)chartWindow.PointsConverter.GetScreenY(low);

		if (y1 <= currentRenderer.LastMouseMove.Y)
			return y2 >= currentRenderer.LastMouseMove.Y;

		return false;
	}

	/// <summary>
	/// The panel menu appears only while the mouse is inside a visible, enabled panel; its last
	/// entry opens the item settings plugin through OpenSettings.
	/// </summary>
	public override NativeContextMenu GetContextMenu(NativeMouseEventArgs e, ChartBase chart)
	{
		if (IsMouseIn && DisplayVariants != DisplayVariants.Disabled && Visible)
		{
			var items = new List<NativeMenuItem>()
			{
				new HideInfoWindowChartCommand(this).ToNativeMenuItem(Chart.CommandProcessor, NativeMenuClickType.Close),
				new NativeMenuSeparator(),
				new InfoWindowShortModeChartCommand(this).ToNativeMenuItem(Chart.CommandProcessor, NativeMenuClickType.Close),
				new NativeMenuSeparator(),
				new ShowInfoWindowSettingsChartCommand(Chart).ToNativeMenuItem(Chart.CommandProcessor, NativeMenuClickType.Close),
				new NativeMenuSeparator(),
				new NativeMenuItem()
				{
					Text = qf.낭냀(),
					Action = OpenSettings
				},
			};

			return new NativeContextMenu() { Items = items };
		}

		return base.GetContextMenu(e, chart);
	}

	/// <summary>
	/// Resets only the docking to Top; the top template keeps whatever bounds it already had.
	/// </summary>
	public void SetDefaultLocation(ChartWindow window)
	{
		Docked = InfoWindowDockingType.Top;
	}

	/// <summary>
	/// Shows the move cursor over the panel, which matches the drag that ProcessMouseDown starts.
	/// </summary>
	internal override NativeCursors GetCursor(ChartMouseNativeEventArgs e)
	{
		if (LastBounds.Contains(e.Location) && Chart.HasCorrectData && Visible && DisplayVariants != DisplayVariants.Disabled)
			return NativeCursors.SizeAll;

		return base.GetCursor(e);
	}
	#endregion

	#region ILocalizable
	/// <summary>
	/// Localizes every item, including those that the current chart kind does not show.
	/// </summary>
	public override void Localize()
	{
		base.Localize();

		foreach (var item in allItems)
			item.Localize();
	}
	#endregion

	#region Settings
	/// <summary>
	/// Sorts each list in place by SortIndex and leaves allItems unsorted. List.Sort is not stable,
	/// so items with equal indices may come out in any order.
	/// </summary>
	private void SortItems()
	{
		foreach (KeyValuePair<InfoWindowShowingType, List<InfoWindowItem>> kvp in itemsByShowingType)
		{
			kvp.Value.Sort((a, b) => a.SortIndex.CompareTo(b.SortIndex));
		}
	}
	/// <summary>
	/// Passes the plugin a callback that applies new priorities, together with the item list of the
	/// chart kind drawn last; the marker includes the chart ID.
	/// </summary>
	private void OpenSettings(NativeMenuItem menuItem)
	{
		var parameters = new PluginParameters();
		parameters.Add(qf.낒냑(), new Action<IEnumerable<IVisualPriority>>(ApplyVisualPriorities));
		parameters.Add(qf.낽(), itemsByShowingType[showingType]);
		parameters.Add(qf.낭냵(), 1);
		parameters.Add(qf.낭냚(), true);

		var cmd = new ApplicationCommandOpenPlugin
		{
			Name = qf.낭냇(),
			Marker = qf.냡넏() + Chart.ID,
			Parameters = parameters
		};
		Application.Instance.SendCommand(cmd);
	}

	/// <summary>
	/// Builds one named group that holds the hidden docking, position and order entries, the
	/// display variant selector, and the visibility, view, font and color sections. The relation
	/// enables those sections only while the selector is on a separate window or attached to the
	/// cursor.
	/// </summary>
	public override IList<SettingItem> Settings
    {
		get
		{
			var settings = new List<SettingItem>();

			settings.AddRange(GetHiddenProperties());

			var displayVariants = new List<SelectItem>
			{
				new SelectItem(qf.냡냧(), (int)DisplayVariants.SeparateWindow) { Text = loc.@_(qf.냡냧(), null, qf.냡냪()) },
				new SelectItem(qf.냡냟(), (int)DisplayVariants.AttachedToCursor) { Text = loc.@_(qf.냡냟(), null, qf.냡냪()) },
				new SelectItem(qf.냎낿(), (int)DisplayVariants.Disabled) { Text = loc.@_(qf.냎낿(), null, qf.냡냪()) }
			};

			var displayVariantRelation = new SettingItemRelationEnability(qf.냡넑(), displayVariants.Where(n =>
			{
				var dv = (DisplayVariants)n.Value;
				return dv == DisplayVariants.SeparateWindow || dv == DisplayVariants.AttachedToCursor;
			}).ToArray());


			// Preselects the entry that matches the current display variant.
			settings.Add(new SettingItemSelectorLocalized(qf.냡넑(), displayVariants.GetItemByValue((int)DisplayVariants), displayVariants, 0) { Text = loc.@_(qf.낣냛(), null, qf.냡냪()) });

			settings.AddRange(GetVisibilityProperties(qf.냡낵(), displayVariantRelation, qf.냡났() + loc.@_(qf.냡낡(), null, qf.냡냪())));

			settings.AddRange(GetViewProperties(qf.냡낵(), displayVariantRelation, qf.냡낲() + loc.@_(qf.냡낕(), null, qf.냡냪())));

			settings.AddRange(GetFontColorsProperties(qf.냡낵(), displayVariantRelation, qf.냡낢() + loc.@_(qf.냡낶(), null, qf.냡냪())));

			settings.AddRange(GetColorsProperties(qf.냡낵(), displayVariantRelation, qf.냡낾() + loc.@_(qf.냡낶(), null, qf.냡냪())));

			var group = new SettingItemGroup(qf.낤넇(), settings, 0)
			{
				Text = loc.@_(qf.낤넇(), null, qf.냡냪())
			};

			return new List<SettingItem>()
			{
				group
			};
		}
		// Reads back the group that the getter writes. Every key is optional, and a missing key
		// leaves its current value. Docking is restored before X and Y, so the position lands on
		// the template for the restored docking. A failed cast or lookup silently stops the
		// restore, so every key after the failing one keeps its old value.
		set
		{
			try
			{
				var settings = new SettingsHolder(value);

				if (settings.TryGetValue(qf.낤넇(), out var groupItem))
				{
					var groupSettings = new SettingsHolder((IList<SettingItem>)groupItem.Value);

					if (groupSettings.TryGetValue(qf.냡낓(), out var setting))
						Docked = (InfoWindowDockingType)setting.Value;

					if (groupSettings.TryGetValue(qf.냡낻(), out setting))
					{
						var bounds = LastBounds;
						bounds.X = (int)setting.Value;
						currentTemplate.Bounds = bounds;
					}

					if (groupSettings.TryGetValue(qf.냡냐(), out setting))
					{
						var bounds = LastBounds;
						bounds.Y = (int)setting.Value;
						currentTemplate.Bounds = bounds;
					}

					// Visibility comes from the view section here; the hidden order group read
					// further down can also carry visibility under the same key pattern.
					if (groupSettings.TryGetValue(qf.냡냝(), out var settingItem))
					{
						if (settingItem.Value is IList<SettingItem> list)
						{
							var values = new SettingsHolder(list);
							foreach (InfoWindowItem item in allItems)
							{
								if (values.TryGetValue(qf.냡냜() + item.Id + qf.냻(), out setting))
									item.Visible = (bool)setting.Value;
							}
						}
					}

					// The stored value is the selected SelectItem, whose Value holds the enum as
					// an int.
					if (groupSettings.TryGetValue(qf.냡넑(), out setting))
						DisplayVariants = (DisplayVariants)((SelectItem)setting.Value).Value;

					if (groupSettings.TryGetValue(qf.냡냻(), out setting))
						ShortMode = (bool)setting.Value;
					if (groupSettings.TryGetValue(qf.냡냁(), out setting))
						HideNAValues = (bool)setting.Value;
					if (groupSettings.TryGetValue(qf.냡냱(), out setting))
						ShowWhenBarHovered = (bool)setting.Value;

					if (groupSettings.TryGetValue(qf.냡냠(), out setting))
						MainFont = (System.Drawing.Font)setting.Value;
					if (groupSettings.TryGetValue(qf.냡낔(), out setting))
						LabelColor = (Color)setting.Value;
					if (groupSettings.TryGetValue(qf.냡냩(), out setting))
						ValueColor = (Color)setting.Value;
					if (groupSettings.TryGetValue(qf.냡냗(), out setting))
						BackColor = (Color)setting.Value;

					// Set once any order or visibility entry has been read, so the lists are
					// sorted a single time at the end instead of once per item.
					var needSort = false;

					if (groupSettings.TryGetValue(qf.냡냿(), out var itemSettingItems))
					{
						if (itemSettingItems.Value is IList<SettingItem> items)
						{
							var values = new SettingsHolder(items);
							foreach (InfoWindowItem item in allItems)
							{
								if (values.TryGetValue(item.Id + qf.냡낫(), out setting))
								{
									item.SortIndex = (int)setting.Value;
									if (!needSort)
										needSort = true;
								}

								if (values.TryGetValue(qf.냡냜() + item.Id + qf.냻(), out setting))
								{
									item.Visible = (bool)setting.Value;
									if (!needSort)
										needSort = true;
								}
							}
						}
					}

					if (needSort)
						SortItems();
				}
			}
			catch
			{
				// ignored
			}
		}

	}
	#endregion

	#region ICurrentSymbol
	/// <summary>
	/// Switching the symbol clears the template caches but requests no redraw.
	/// </summary>
	public Symbol CurrentSymbol
	{
		get => currentSymbol;
		set
		{
			currentSymbol = value;
			ClearCache();
		}
	}
	#endregion

	/// <summary>
	/// Only the top and bottom templates are reset; changesDaySummaryTemplate keeps its allocator.
	/// </summary>
	public void ClearCache()
	{
		topTemplate?.InitAllocator();
		bottomTemplate?.InitAllocator();
	}

	#region Settings Groups
	/// <summary>
	/// These entries are saved but never shown to the user, so docking, position and per-item order
	/// survive a reload; the setter reads them back under the same keys.
	/// </summary>
	protected IList<SettingItem> GetHiddenProperties()
	{
		IList<SettingItem> settings = new List<SettingItem>();

		settings.Add(new SettingItemInteger(qf.냡낓(), (int)Docked) { VisibilityMode = VisibilityMode.HiddenAlways });
		settings.Add(new SettingItemInteger(qf.냡낻(), LastBounds.X) { VisibilityMode = VisibilityMode.HiddenAlways });
		settings.Add(new SettingItemInteger(qf.냡냐(), LastBounds.Y) { VisibilityMode = VisibilityMode.HiddenAlways });

		var itemGroup = new SettingItemGroup() { Name = qf.냡냿(), };

		foreach (InfoWindowItem item in allItems)
			itemGroup.AddItem(new SettingItemInteger(item.Id + qf.냡낫(), item.SortIndex));

		itemGroup.VisibilityMode = VisibilityMode.HiddenAlways;
		settings.Add(itemGroup);

		return settings;
	}

	/// <summary>
	/// The indices 1 to 3 set the display order; the hover option is left out when the instance is
	/// one of the two renderer types checked below.
	/// </summary>
	protected virtual IList<SettingItem> GetVisibilityProperties(string groupName, SettingItemRelationEnability relation, string separatorGroup = null)
	{
		IList<SettingItem> settings = new List<SettingItem>();

		settings.Add(new SettingItemBoolean(qf.냡냻(), ShortMode, 1)
		{
			Text = loc.@_(qf.낤냒(), null, qf.냡냪()),
			Relation = relation,
		});

		settings.Add(new SettingItemBoolean(qf.냡냁(), HideNAValues, 2)
		{
			Text = loc.@_(qf.냡넊(), null, qf.냡냪()),
			Relation = relation,
		});

		if (this is not ChangesDaySummaryRenderer && this is not InfoWindowNoTradesRenderer)
		{
			settings.Add(new SettingItemBoolean(qf.냡냱(), ShowWhenBarHovered, 3)
			{
				Text = loc.@_(qf.냡냃(), null, qf.냡냪()),
				Relation = relation,
			});
		}

		return settings;
	}
	
	/// <summary>
	/// Creates one checkbox per item, numbered from 2 in allItems order, with the two trade count
	/// item types skipped. All of them sit in a single localized boolean group with a separator,
	/// under the keys that the setter reads back.
	/// </summary>
	protected virtual IList<SettingItem> GetViewProperties(string groupName, SettingItemRelationEnability relation, string separatorGroup = null)
	{
		IList<SettingItem> settings = new List<SettingItem>();
		var sep = new SettingItemSeparatorGroup(loc.@_(qf.냡냒(), null, qf.냡냪()), 200);
		var id = 2;
		foreach (InfoWindowItem item in allItems)
		{
			if (item is TotalTradesCountItem or AskTradesCountItem)
				continue;

			var setting = new SettingItemBoolean(qf.냡냜() + item.Id + qf.냻(), item.Visible, id++)
			{
				Text = item.LocalizedLongLabel,
				Relation = relation,
			};

			if (item is VolumeItem && replaceVolumeLabel)
				setting.Text = loc.@_(qf.냡넇(), null, qf.냡냪());

			settings.Add(setting);
		}


		return [new SettingItemBooleanLocalized(qf.냡냝(), settings, 10)
		{
			Relation = relation,
			SeparatorGroup = sep
		}];

	}
	protected virtual IList<SettingItem> GetFontColorsProperties(string group, SettingItemRelationEnability relation, string separatorGroup = null)
	{
		var settings = new List<SettingItem>();
		settings.Add(new SettingItemFont(qf.냡냠(), MainFont, 0) { Text = qf.낒냵()});

		return settings;
	}
	/// <summary>
	/// Adds three color entries for labels, values and background, all with index 0.
	/// </summary>
	protected virtual IList<SettingItem> GetColorsProperties(string group, SettingItemRelationEnability relation, string separatorGroup = null)
	{
		var settings = new List<SettingItem>();
		settings.Add(new SettingItemColor(qf.냡낔(), LabelColor, 0) { Text = qf.냭냕() });
		settings.Add(new SettingItemColor(qf.냡냩(), ValueColor, 0) { Text = qf.납냾() });
		settings.Add(new SettingItemColor(qf.냡냗(), BackColor, 0) { Text = qf.낣낦() });
		return settings;
	}
	#endregion

	#region Methods
	/// <summary>
	/// The renderer computes new bounds from the current ones and the bounds of the other two
	/// templates, and it may return a different docking. Setting Docked first can switch
	/// currentTemplate, so the new bounds go to the template for the new docking.
	/// </summary>
	private void UpdateLocation()
	{
		var b = currentTemplate.Bounds;
		Docked = currentRenderer.UpdateBounds(ref b, Docked, bottomTemplate.Bounds, changesDaySummaryTemplate.Bounds);
		currentTemplate.Bounds = b;
	}
	#endregion

	#region Properties

	/// <summary>
	/// Starts true and becomes false only in Dispose.
	/// </summary>
	public bool IsAlive
	{
		get => isAlive;
		private set => isAlive = value;
	}

	#endregion

	/// <summary>
	/// Each priority is matched to an item by its IVisualPriority Id, so every Id passed in must
	/// exist in allItems.
	/// Order, row and visibility are copied, and the shared lists are then re-sorted.
	/// </summary>
	private void ApplyVisualPriorities(IEnumerable<IVisualPriority> priorities)
	{
		// A null input is ignored; otherwise the priorities are copied with ToList before they are
		// enumerated.
		if(priorities == null)
			return;

		foreach (var item in priorities.ToList())
		{
			var infoItem = allItems.Find(x => ((IVisualPriority)x).Id == item.Id);
			infoItem.SortIndex = item.SortIndex;
			infoItem.RowIndex = item.RowIndex;
			infoItem.Visible = item.Visible;
		}

		SortItems();
	}
	#endregion
}
