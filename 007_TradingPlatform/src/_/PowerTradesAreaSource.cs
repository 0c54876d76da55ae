/*
 * Builds, keeps and draws the power-trade areas for one chart renderer item, and draws the hover
 * info box for an area. 낰 cancels any earlier load and clears the areas. It then asks the symbol,
 * on a background task, for history aggregated with the settings' filters, turns each power-trades
 * item into a PowerTradesArea and subscribes to new items. Live items also get a Level2 ratio and
 * may play a sound or send a message. The first 낿 overload runs on every paint: it positions and
 * draws each visible area, rebuilds its collider and reports the hovered area. 낣 and 냯 stop
 * loading and clear the areas, in that order, and settings changes drive reloads.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.History.Aggregations;
using TradingPlatform.BusinessLayer.Media.Messengers;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.BusinessLayer.PowerTrades;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.Utils;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.PowerTrades;
using Strings = g.qf;
using PowerTradesColliders;
using PowerTradesSelection;
using HistoryAggregationPowerTradesParameters = TradingPlatform.BusinessLayer.PowerTrades.PowerTradesParameters;

namespace 냣;

/// <summary>
/// Settings events are subscribed in the constructor and unsubscribed in Dispose, so Dispose must
/// run before the settings object is reused elsewhere.
/// </summary>
internal class PowerTradesAreaSource : IThemeChanged, IDisposable
{
	private Chart chartWindow;

	private readonly PowerTradesRendererItemSettings settings;

	private Symbol currentSymbol;

	/// <summary>
	/// Replaced with a fresh source each time 낣 cancels, so a later load never starts with an
	/// already-cancelled token.
	/// </summary>
	private CancellationTokenSource cancellationTokenSource;

	private Task loadingTask;

	private bool isLoadedSuccessfully;

	/// <summary>
	/// Level2 snapshots are refreshed through 낒넄냥 each time a live area arrives and are read only
	/// while that area's ratio is computed.
	/// </summary>
	private Level2Item[] level2Bids;

	private Level2Item[] level2Asks;

	/// <summary>
	/// Assigned only after a full, uncancelled load, so it is the only history whose NewHistoryItem
	/// event is subscribed.
	/// </summary>
	private HistoricalData powerTradesHistory;

	/// <summary>
	/// Invoked by UpdateLevel2 for every area processed after a successful load, and must return
	/// the current bid and ask levels.
	/// </summary>
	internal Func<(Level2Item[] Bids, Level2Item[] Asks)> 낒넄냥;

	/// <summary>
	/// Assigned only in OnThemeChanged, which must run before an info box is drawn.
	/// </summary>
	private Brush infoBackgroundBrush;

	private readonly StringFormat centerStringFormat;

	private bool useCustomTickSize;

	private double customTickSize;

	/// <summary>
	/// Holds every area built so far, and MaxCumulative, which DrawFigure uses to scale figure
	/// sizes.
	/// </summary>
	private readonly TradesAreasData tradesAreasData = new TradesAreasData();

	public int Index => settings.Index;

	public bool Visible
	{
		get
		{
			return settings.Enabled;
		}
		set
		{
			// Only stops and clears here; a new load is started by 낰.
			settings.Enabled = value;
			낣();
			냯();
		}
	}

	public event Action<PowerTradesArea> OnPowerTradesAreaAdded;

	public event Action<int> OnCollectionChanged;

	public Symbol CurrentSymbol
	{
		get
		{
			return currentSymbol;
		}
		set
		{
			currentSymbol = value;
		}
	}

	internal bool IsLoadedSuccessfully
	{
		get
		{
			return isLoadedSuccessfully;
		}
		private set
		{
			isLoadedSuccessfully = value;
		}
	}

	/// <summary>
	/// True only while the task is in the Running state; a task that is still waiting to start
	/// reports false.
	/// </summary>
	public bool IsLoading
	{
		get
		{
			if (loadingTask != null)
			{
				return loadingTask.Status == TaskStatus.Running;
			}
			return false;
		}
	}

	public bool UseCustomTickSize
	{
		get
		{
			return useCustomTickSize;
		}
		set
		{
			useCustomTickSize = value;
		}
	}

	public double CustomTickSize
	{
		get
		{
			return customTickSize;
		}
		set
		{
			customTickSize = value;
		}
	}

	public event Action FiltersChanged;

	public PowerTradesAreaSource(Chart chartWindow, PowerTradesRendererItemSettings settings)
	{
		this.chartWindow = chartWindow;
		this.settings = settings;
		cancellationTokenSource = new CancellationTokenSource();
		level2Bids = new Level2Item[0];
		level2Asks = new Level2Item[0];
		centerStringFormat = new StringFormat
		{
			LineAlignment = StringAlignment.Center,
			Alignment = StringAlignment.Center
		};
		settings.OnPowerTradesCalculationSettingsChanged += OnCalculationSettingsChanged;
		settings.OnPowerTradesEnabledChanged += OnEnabledChanged;
	}

	/// <summary>
	/// Areas are drawn in collection order and a fresh collider is built each paint. The hovered
	/// area is the one under the last mouse position that has the smallest collider radius, so a
	/// small figure on top of a larger one wins.
	/// </summary>
	public void 낿(Graphics g, ChartWindow activeChartWindow, out AreaWithRadius hoveredArea)
	{
		hoveredArea = null;
		if (!IsLoadedSuccessfully)
		{
			return;
		}
		ChartCashItemSeriesCacheScreenData chartCashItemSeriesCacheScreenData = chartWindow.MainCashItemSeries.ChartScreenData.First();
		ChartCashItemSeriesCacheScreenData chartCashItemSeriesCacheScreenData2 = chartWindow.MainCashItemSeries.ChartScreenData.Last();
		float num = float.MaxValue;
		foreach (PowerTradesArea area in tradesAreasData.areaCollection)
		{
			if (area == null)
			{
				continue;
			}
			// Reset first so an area skipped as off-screen keeps no stale rectangle or collider
			// from an earlier paint.
			area.m_rectangle = RectangleF.Empty;
			area.m_collider = CreateCollider(settings.DisplayMode);
			// Both ends are earlier than the first on-screen bar, so the area is off to the left
			// and is skipped.
			if (area.Data.LeftTime.Ticks < chartCashItemSeriesCacheScreenData.Time && area.Data.RightTime.Ticks < chartCashItemSeriesCacheScreenData.Time)
			{
				continue;
			}
			// An area entirely right of the last on-screen bar ends the whole paint, so any areas
			// after it in the collection are not drawn either.
			if (area.Data.LeftTime.Ticks > chartCashItemSeriesCacheScreenData2.Time && area.Data.RightTime.Ticks > chartCashItemSeriesCacheScreenData2.Time && chartCashItemSeriesCacheScreenData2.BaseIntervalIndex != -1)
			{
				return;
			}
			long ticks = area.Data.LeftTime.Ticks;
			long ticks2 = area.Data.RightTime.Ticks;
			// Each edge time is snapped to the exact start time of the bar that contains it, so
			// edges line up with bar positions on screen.
			int leftIndex = (int)chartWindow.MainCashItemSeries.FindIntervalExactly(area.Data.LeftTime.Ticks);
			int rightIndex = (int)chartWindow.MainCashItemSeries.FindIntervalExactly(area.Data.RightTime.Ticks);
			ticks = chartWindow.MainCashItemSeries.FindTimeExactly(leftIndex);
			ticks2 = chartWindow.MainCashItemSeries.FindTimeExactly(rightIndex);
			// Prices go through the same relative or log conversion as the main series before
			// GetScreenY, so the boxes match a converted price scale.
			double dataValue = ConvertValue(chartWindow.mainPriceRenderer.cashSettings, area.Data.MaxPrice);
			double dataValue2 = ConvertValue(chartWindow.mainPriceRenderer.cashSettings, area.Data.MinPrice);
			float num2 = (float)activeChartWindow.PointsConverter.GetScreenX(ticks);
			// The right edge covers the full width of the last bar, less 2 pixels.
			float num3 = (float)activeChartWindow.PointsConverter.GetScreenX(ticks2) + chartWindow.BarsWidth - 2f;
			long ticks5 = chartWindow.MainCashItemSeries.CashItem.historicalData[0].TicksLeft;
			// When the area ends after the left time of the bar at index 0, it is collapsed to
			// that one bar's width.
			if (area.Data.RightTime.Ticks > ticks5)
			{
				num2 = (float)activeChartWindow.PointsConverter.GetScreenX(ticks5);
				num3 = num2 + chartWindow.BarsWidth - 2f;
			}
			float num4 = (float)activeChartWindow.PointsConverter.GetScreenY(dataValue);
			float num5 = (float)activeChartWindow.PointsConverter.GetScreenY(dataValue2);
			// The minimum height is 1 pixel, so a zone with MinPrice equal to MaxPrice still
			// shows, drawn as the line below.
			float height = Math.Max(1f, num5 - num4);
			area.SetRectangle(num2, num4, num3 - num2, height);
			var (pen, brush) = settings.ActiveColoringMode.GetStyle(area);
			float num6 = area.m_rectangle.Left + area.m_rectangle.Width / 2f;
			float num7 = area.m_rectangle.Bottom - area.m_rectangle.Height / 2f;
			if (settings.DisplayMode == PowerTradesDisplayMode.TradesArea)
			{
				// The rectangle collider takes the centre, then x, y, width and height.
				area.m_collider.UpdateCollider(new float[6] { num6, num7, num2, num4, num3 - num2, height });
				if (area.m_rectangle.Height <= 1f)
				{
					g.DrawLine(pen, area.m_rectangle.Left, area.m_rectangle.Top, area.m_rectangle.Right, area.m_rectangle.Top);
				}
				else
				{
					g.DrawRectangle(pen, area.m_rectangle.X, area.m_rectangle.Y, area.m_rectangle.Width, area.m_rectangle.Height);
					g.FillRectangle(brush, area.m_rectangle);
				}
			}
			else
			{
				DrawFigure(g, area, num6, num7, pen, brush);
			}
			if (settings.ShowValue && settings.ValueFont != null && settings.ValueTextBrush != null && CurrentSymbol != null)
			{
				string text = ((settings.FormatProvider != null) ? settings.FormatProvider.FormatQuantity(area.Data.CumulativeVolume, CurrentSymbol, Application.Instance.NeedDisplayQuantityInLots(CurrentSymbol.SymbolType)) : CurrentSymbol.FormatQuantity(area.Data.CumulativeVolume));
				g.MeasureString(text, settings.ValueFont);
				g.DrawString(text, settings.ValueFont, settings.ValueTextBrush, num6, num7, centerStringFormat);
			}
			// Keeping the smallest InternalRadius seen so far selects the innermost of several
			// overlapping hits.
			if (chartWindow.lastMouseMoveArgs != null && area.m_collider.CheckCollision(((NativeMouseEventArgs)chartWindow.lastMouseMoveArgs).Location) && area.m_collider.InternalRadius < num)
			{
				num = area.m_collider.InternalRadius;
				hoveredArea = new AreaWithRadius(area, area.m_collider.InternalRadius);
			}
		}
	}

	/// <summary>
	/// val is the radius of a circle around the centre, and every shape fits inside that circle, so
	/// figure sizes stay comparable across modes.
	/// </summary>
	private void DrawFigure(Graphics g, PowerTradesArea powerTradesArea, float centerX, float centerY, Pen pen, Brush brush)
	{
		// The size is the volume share of the largest area, scaled to MaxFigureSize and clamped to
		// the min and max sizes. For example, volume 50 of a maximum 200 with MaxFigureSize 40
		// gives 10, which is raised to MinFigureSize if that is larger.
		float val = (float)Math.Clamp(powerTradesArea.Data.CumulativeVolume / tradesAreasData.MaxCumulative * (double)settings.MaxFigureSize, settings.MinFigureSize, settings.MaxFigureSize);
		PointF[] array;
		if (settings.DisplayMode == PowerTradesDisplayMode.Circle)
		{
			RectangleF rectangleF = new RectangleF(centerX - val, centerY - val, val * 2f, val * 2f);
			powerTradesArea.m_collider.UpdateCollider(new float[3] { centerX, centerY, val });
			g.FillEllipse(brush, rectangleF);
			g.DrawEllipse(pen, rectangleF);
		}
		else if (settings.DisplayMode == PowerTradesDisplayMode.Square)
		{
			// Side = r·√2 makes the half-diagonal equal r, so the square sits inside the circle: r
			// 10 gives side about 14.14.
			float num = (float)(val * 1.41421356);
			RectangleF rectangleF2 = new RectangleF(centerX - num / 2f, centerY - num / 2f, num, num);
			powerTradesArea.m_collider.UpdateCollider(new float[6] { centerX, centerY, rectangleF2.X, rectangleF2.Y, rectangleF2.Width, rectangleF2.Height });
			g.FillRectangle(brush, rectangleF2);
			g.DrawRectangle(pen, rectangleF2.X, rectangleF2.Y, rectangleF2.Width, rectangleF2.Height);
		}
		else
		{
			if (settings.DisplayMode != PowerTradesDisplayMode.Triangle)
			{
				return;
			}
			// Side = r·√3 with the apex at r above and the base at r/2 below the centre gives an
			// equilateral triangle inside the circle: r 10 gives side about 17.32.
			float num2 = (float)(val * 1.73205081);
			float num3 = val / 2f;
			PointF pointF = new PointF(centerX - num2 / 2f, centerY + num3);
			PointF pointF2 = new PointF(centerX, centerY - val);
			PointF pointF3 = new PointF(centerX + num2 / 2f, centerY + num3);
			// The triangle collider takes the radius first, then the centre and the three
			// vertices.
			powerTradesArea.m_collider.UpdateCollider(new float[9] { val, centerX, centerY, pointF.X, pointF.Y, pointF2.X, pointF2.Y, pointF3.X, pointF3.Y });
			g.FillPolygon(brush, array = new PointF[3] { pointF, pointF2, pointF3 });
			g.DrawPolygon(pen, array);
		}
	}

	/// <summary>
	/// Draws the info box only for the hovered area and only when the info container is enabled.
	/// Each selected statistic is appended through FormatInfoLine; the NaN basis ratio and a NaN or
	/// default Level2 ratio are left out.
	/// </summary>
	internal void 낿(Graphics g, PowerTradesArea area, ChartWindow activeChartWindow)
	{
		if (area.IsHovered && CurrentSymbol != null && settings.InfoContainerSettings.Enabled)
		{
			string text = settings.ShortName;
			if (settings.InfoContainerSettings.ShowVolume)
			{
				text += FormatInfoLine(Strings.냭낡(), area.Data.CumulativeVolume, string.IsNullOrWhiteSpace(text), needDisplayAsQuantity: true);
			}
			if (settings.InfoContainerSettings.ShowBuyVolume)
			{
				text += FormatInfoLine(Strings.냭낲(), area.Data.CumulativeBuyVolume, string.IsNullOrWhiteSpace(text), needDisplayAsQuantity: true);
			}
			if (settings.InfoContainerSettings.ShowSellVolume)
			{
				text += FormatInfoLine(Strings.냭낕(), area.Data.CumulativeSellVolume, string.IsNullOrWhiteSpace(text), needDisplayAsQuantity: true);
			}
			if (settings.InfoContainerSettings.ShowDeltaPercent)
			{
				text += FormatInfoLine(Strings.냭낢(), area.Data.DeltaPercent, string.IsNullOrWhiteSpace(text));
			}
			if (settings.InfoContainerSettings.ShowBasisRatioPercent && !double.IsNaN(area.Data.BasisRatioPercent))
			{
				text += FormatInfoLine(Strings.냭낶(), area.Data.BasisRatioPercent, string.IsNullOrWhiteSpace(text));
			}
			if (settings.InfoContainerSettings.ShowLevel2RatioPercent && !area.Leve2RatioPercent.IsNanOrDefault())
			{
				text += FormatInfoLine(Strings.냭낾(), area.Leve2RatioPercent, string.IsNullOrWhiteSpace(text));
			}
			SizeF sizeF = g.MeasureString(text, settings.InfoContainerSettings.Font);
			// The label's x is the middle of the part of the area that lies inside the client
			// rectangle, so it stays on screen when the area is partly scrolled off.
			float left = ((area.m_rectangle.Left < activeChartWindow.ClientRectangle.Left) ? activeChartWindow.ClientRectangle.Left : area.m_rectangle.Left);
			float num = ((area.m_rectangle.Right > activeChartWindow.ClientRectangle.Right) ? activeChartWindow.ClientRectangle.Right : area.m_rectangle.Right);
			float x = left + (num - left) / 2f;
			float y = 0f;
			// The label is centred on the top edge when the top is visible; otherwise it goes
			// below the bottom edge. When neither edge is inside the client rectangle, nothing is
			// drawn, since y is still 0 at that check.
			if (area.m_rectangle.Top > activeChartWindow.ClientRectangle.Top)
			{
				y = area.m_rectangle.Top - sizeF.Height / 2f;
			}
			else
			{
				if (!(area.m_rectangle.Bottom < activeChartWindow.ClientRectangle.Bottom))
				{
					if (y == 0f)
					{
						return;
					}
				}
				y = area.m_rectangle.Bottom + sizeF.Height / 2f;
			}
			var (pen, _) = settings.ActiveColoringMode.GetStyle(area);
			Rectangle rect = new Rectangle((int)(x - sizeF.Width / 2f), (int)(y - sizeF.Height / 2f), (int)sizeF.Width, (int)sizeF.Height);
			// The background is a rounded rectangle with a 4-pixel corner radius, and the text
			// uses the pen colour of the area's current style.
			g.FillPath(infoBackgroundBrush, 낿(rect, 4));
			g.DrawString(text, settings.InfoContainerSettings.Font, pen.Brush, x, y, centerStringFormat);
		}
	}

	/// <summary>
	/// Quantities use the settings' format provider when present, which also decides on lots. Other
	/// values get a fixed suffix string. The separator prefix is left off when nothing comes before
	/// the line.
	/// </summary>
	private string FormatInfoLine(string name, double value, bool isNameEmpty, bool needDisplayAsQuantity = false)
	{
		string text = ((!needDisplayAsQuantity) ? $"{value}{Strings.냶냂()}" : ((settings.FormatProvider != null) ? settings.FormatProvider.FormatQuantity(value, CurrentSymbol, Application.Instance.NeedDisplayQuantityInLots(CurrentSymbol.SymbolType)) : CurrentSymbol.FormatQuantity(value)));
		string text2 = name + Strings.낭넉() + text;
		if (isNameEmpty)
		{
			return text2;
		}
		return Strings.냭낓() + text2;
	}

	/// <summary>
	/// Clears IsSelected on every area and sets it on areas whose LeftTime equals time. The loop
	/// stops early only when a matching area was already selected. A default time leaves the
	/// selection unchanged.
	/// </summary>
	public void 낿(DateTime time)
	{
		if (tradesAreasData?.areaCollection == null || time == default(DateTime))
		{
			return;
		}
		foreach (PowerTradesArea item in tradesAreasData.areaCollection)
		{
			bool isSelected = false;
			if (item != null)
			{
				if (item.IsSelected)
				{
					item.IsSelected = false;
					isSelected = true;
				}
				DateTime leftTime = item.Data.LeftTime;
				if (leftTime.Equals(time))
				{
					item.IsSelected = true;
					if (isSelected)
					{
						break;
					}
				}
			}
		}
	}

	/// <summary>
	/// Order matters: stop and clear first, then return if the main series has no bars, then load
	/// on a background task. That task is bound to the token read here, so a later 낣 cancels both
	/// the task and the history request.
	/// </summary>
	internal void 낰()
	{
		낣();
		냯();
		if (chartWindow.MainCashItemSeries == null || chartWindow.MainCashItemSeries.Count == 0)
		{
			return;
		}
		CancellationToken token = cancellationTokenSource.Token;
		loadingTask = Task.Factory.StartNew(delegate
		{
			// Stays false while the history is first read, so ProcessHistoryItem skips Level2,
			// sound and messages for past items.
			IsLoadedSuccessfully = false;
			try
			{
				settings.DeltaCalculationType = VolumeProfileUtils.ConvertToDeltaCalculationType(chartWindow.VolumeAnalysisRenderersSet.GeneralSettings.DeltaCalculationType, chartWindow.Model.Symbol);
				// The request starts at the time of the oldest bar, found by seeking from Begin.
				DateTime timeLeft = chartWindow.MainCashItemSeries.CashItem.historicalData[0, SeekOriginHistory.Begin].TimeLeft;
				Symbol symbol = CurrentSymbol;
				HistoryRequestParameters historyRequestParameters = new HistoryRequestParameters();
				HistoryAggregationPowerTradesParameters historyAggregationPowerTradesParameters = new HistoryAggregationPowerTradesParameters
				{
					TimeInterval = (int)settings.TimeInterval,
					MinTradeVolume = settings.MinTradeVolume,
					MaxTradeVolume = settings.MaxTradeVolume,
					MinZoneHeight = settings.MinZoneHeight,
					MaxZoneHeight = settings.MaxZoneHeight,
					DeltaFilter = settings.DeltaFilter,
					BasisRatioFilter = settings.BasisRatioFilter,
					FilteringVolumeBySamePrice = settings.FilteringVolumeBySamePrice,
					TotalVolume = settings.TotalVolume,
					BasisVolumeInterval = (int)settings.BasisVolumeInterval
				};
				// A NaN or default CustomTickSize is sent as null.
				historyAggregationPowerTradesParameters.CustomTickSize = (CustomTickSize.IsNanOrDefault() ? null : new double?(CustomTickSize));
				historyAggregationPowerTradesParameters.FiltrationSide = settings.FiltrationSide;
				historyAggregationPowerTradesParameters.DeltaCalculationType = settings.DeltaCalculationType;
				historyRequestParameters.Aggregation = new HistoryAggregationPowerTrades(historyAggregationPowerTradesParameters);
				historyRequestParameters.FromTime = timeLeft;
				historyRequestParameters.CancellationToken = token;
				historyRequestParameters.SessionsContainer = settings.CustomSessionContainer;
				HistoricalData history = symbol.GetHistory(historyRequestParameters);
				for (int i = 0; i < history.Count; i++)
				{
					if (token.IsCancellationRequested)
					{
						break;
					}
					IHistoryItem item = history[i, SeekOriginHistory.Begin];
					ProcessHistoryItem(item);
				}
				// A cancelled load disposes its history and never subscribes, so a superseded load
				// adds no live items.
				if (token.IsCancellationRequested)
				{
					history.Dispose();
					return;
				}
				powerTradesHistory = history;
				powerTradesHistory.NewHistoryItem += OnNewHistoryItem;
				IsLoadedSuccessfully = true;
			}
			catch (Exception ex)
			{
				Core.Instance.Loggers.Log(ex, Strings.냕냜());
			}
		}, token);
	}

	private void OnNewHistoryItem(object sender, HistoryEventArgs e)
	{
		ProcessHistoryItem(e.HistoryItem);
	}

	/// <summary>
	/// Items that are not power-trades items are ignored. Every area is stored and announced
	/// through OnPowerTradesAreaAdded, but only areas that arrive after a successful load get the
	/// Level2 ratio, sound and message.
	/// </summary>
	private void ProcessHistoryItem(IHistoryItem item)
	{
		if (!(item is IPowerTradesHistoryItem tradesHistoryItem))
		{
			return;
		}
		PowerTradesArea powerTradesArea = new PowerTradesArea(tradesHistoryItem, settings.Name, settings.Index);
		if (IsLoadedSuccessfully)
		{
			UpdateLevel2();
			// A positive delta is compared with the bid sizes; zero or negative delta is compared
			// with the ask sizes.
			Level2Item[] source = ((!(powerTradesArea.Data.Delta > 0.0)) ? level2Asks : level2Bids);
			powerTradesArea.Leve2RatioPercent = CalculateLevel2RatioPercent(source, powerTradesArea.Data.CumulativeVolume);
			if (settings.ActiveColoringMode.AllowPlayAlertSound)
			{
				PlaySound(settings.ActiveColoringMode.GetSoundFilePath(powerTradesArea));
			}
			if (settings.ActiveColoringMode.AllowSendToTelegram)
			{
				IPowerTradesHistoryItem data = powerTradesArea.Data;
				string text = $"{Strings.냭낻()}{CurrentSymbol.FormatQuantity(data.CumulativeVolume)}{Strings.냭냐()}{data.DeltaPercent}{Strings.냶냂()}";
				if (!data.BasisRatioPercent.IsNanOrDefault())
				{
					text += $"{Strings.냭냝()}{data.BasisRatioPercent}";
				}
				text += $"{Strings.냭냜()}{data.MinPrice}{Strings.넌냷()}{data.MaxPrice}";
				// The message is sent only when the Telegram messenger is available, and without a
				// cancellation token.
				IMessenger telegram = Core.Instance.Messengers.Telegram;
				if (telegram != null)
				{
					MessengerMessage messengerMessage = new MessengerMessage();
					messengerMessage.Title = $"{Strings.냭냻()}{CurrentSymbol}{Strings.냬()}";
					messengerMessage.Text = text;
					telegram.SendMessage(messengerMessage, CancellationToken.None);
				}
			}
		}
		tradesAreasData.AddArea(powerTradesArea);
		OnPowerTradesAreaAdded?.Invoke(powerTradesArea);
	}

	/// <summary>
	/// Unsubscribes before disposing so no new item reaches ProcessHistoryItem from a disposed
	/// history.
	/// </summary>
	internal void 낣()
	{
		cancellationTokenSource?.Cancel();
		cancellationTokenSource = new CancellationTokenSource();
		if (powerTradesHistory != null)
		{
			powerTradesHistory.NewHistoryItem -= OnNewHistoryItem;
			powerTradesHistory.Dispose();
			powerTradesHistory = null;
		}
	}

	/// <summary>
	/// Raises OnCollectionChanged with this item's Index so listeners can drop its areas.
	/// </summary>
	public void 냯()
	{
		tradesAreasData.Clear();
		IsLoadedSuccessfully = false;
		OnCollectionChanged?.Invoke(settings.Index);
	}

	private void UpdateLevel2()
	{
		var (bids, asks) = 낒넄냥();
		level2Bids = bids;
		level2Asks = asks;
	}

	/// <summary>
	/// The result is the area volume as a percentage of the summed level sizes, rounded to 2
	/// places: 30 against sizes totalling 120 gives 25. A NaN or default sum, or a null symbol,
	/// gives NaN.
	/// </summary>
	private double CalculateLevel2RatioPercent(IEnumerable<Level2Item> level2Items, double value)
	{
		if (CurrentSymbol == null)
		{
			return double.NaN;
		}
		double num = level2Items.Sum((Level2Item c) => c.Size);
		if (!num.IsNanOrDefault())
		{
			return Math.Round(value / num * 100.0, 2);
		}
		return double.NaN;
	}

	public void Dispose()
	{
		낣();
		냯();
		if (settings != null)
		{
			settings.OnPowerTradesCalculationSettingsChanged -= OnCalculationSettingsChanged;
			settings.OnPowerTradesEnabledChanged -= OnEnabledChanged;
		}
	}

	public void OnThemeChanged()
	{
		infoBackgroundBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.SecondaryBackColor);
	}

	/// <summary>
	/// A settings change reloads when visible; otherwise it only stops and clears.
	/// </summary>
	private void OnCalculationSettingsChanged()
	{
		if (Visible)
		{
			낰();
		}
		else
		{
			낣();
			냯();
		}
	}

	private void OnEnabledChanged()
	{
		FiltersChanged?.Invoke();
	}

	public bool 낿(out DateTime time)
	{
		time = default(DateTime);
		return true;
	}

	/// <summary>
	/// Circle and Triangle get their own colliders; every other mode, including Square and
	/// TradesArea, uses the rectangle collider.
	/// </summary>
	private IPowerTradesCollider CreateCollider(PowerTradesDisplayMode displayMode)
	{
		return displayMode switch
		{
			PowerTradesDisplayMode.Circle => default(CircleCollider), 
			PowerTradesDisplayMode.Triangle => new TriangleCollider(), 
			_ => default(RectangleCollider), 
		};
	}

	/// <summary>
	/// A null settings object, or any data type other than Relative or Log, returns the price
	/// unchanged.
	/// </summary>
	private double ConvertValue(ChartCashItemSeriesSettings cashSettings, double value)
	{
		if (cashSettings == null)
		{
			return value;
		}
		return cashSettings.DataType switch
		{
			ChartCashItemSeriesDataType.Relative => cashSettings.relativeDataConverter.Calculate(value), 
			ChartCashItemSeriesDataType.Log => cashSettings.logDataConverter.Calculate(value), 
			_ => value, 
		};
	}

	/// <summary>
	/// Builds a rounded-rectangle path clockwise from the top-left corner. Each corner arc sits in
	/// a square of 2·radius, so a 100×20 box with radius 4 uses 8×8 corner squares; radius 0 yields
	/// a plain rectangle.
	/// </summary>
	public GraphicsPath 낿(Rectangle rectangle, int radius)
	{
		int num = radius * 2;
		Size size = new Size(num, num);
		Rectangle rect = new Rectangle(rectangle.Location, size);
		GraphicsPath graphicsPath = new GraphicsPath();
		if (radius == 0)
		{
			graphicsPath.AddRectangle(rectangle);
			return graphicsPath;
		}
		graphicsPath.AddArc(rect, 180f, 90f);
		rect.X = rectangle.Right - num;
		graphicsPath.AddArc(rect, 270f, 90f);
		rect.Y = rectangle.Bottom - num;
		graphicsPath.AddArc(rect, 0f, 90f);
		rect.X = rectangle.Left;
		graphicsPath.AddArc(rect, 90f, 90f);
		graphicsPath.CloseFigure();
		return graphicsPath;
	}

	/// <summary>
	/// Null or empty names play nothing, and relative names are resolved against the sounds folder.
	/// </summary>
	private void PlaySound(string fileName)
	{
		if (!string.IsNullOrEmpty(fileName))
		{
			Application.Instance.SendCommand(new ApplicationCommandPlaySound
			{
				SoundPath = (Path.IsPathRooted(fileName) ? fileName : Path.Combine(FilesHelper.SoundsFolder, fileName))
			});
		}
	}
}
