/*
 * Draws a horizontal POC line with an optional second POC line, plus two clickable menus: one
 * picks the volume analysis field and the other picks the time range (presets, a date picker
 * plugin, or quarters of a quarterly future). The chart is taken from the first Draw call, which
 * also subscribes the mouse handlers that feed both menus; Dispose unsubscribes them. Menu actions
 * write to the POCLineDataCacheTool and then raise DisplayedParametersChanged, which refreshes the
 * menu labels. TickAsync reloads the data when a rolling range moves forward.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.Utils;
using DatePickerParams = TradingPlatform.PresentationLayer.Plugins.Plugins.PluginParameters.DatePickerParams;
using DatePickerPluginFormat = TradingPlatform.PresentationLayer.Plugins.Plugins.PluginParameters.DatePickerPluginFormat;

namespace TradingPlatform.PresentationLayer.Renderers.Chart;

/// <summary>
/// Class for drawing POC line.
/// </summary>
public class POCLineToolView : HorizontalLineToolView
{
	/// <summary>
	/// View menu HostingObject.
	/// </summary>
	private HostingObject botHostingMenu;

	/// <summary>
	/// Calculate menu.
	/// </summary>
	private HostingObject calculateHostingMenu;

	/// <summary>
	/// Data cache tool for POC line.
	/// </summary>
	private POCLineDataCacheTool pocDataCacheTool;

	/// <summary>
	/// Chart the tool is drawn on.
	/// </summary>
	protected Chart chart;

	/// <inheritdoc />
	public override string Title => TradingPlatform.BusinessLayer.Chart.DrawingType.POCLine.GetDescription();

	/// <summary>
	/// Gets or sets a value indicating whether it's possible to change date range.
	/// </summary>
	protected bool AllowChangeRange
	{
		get;
		set;
	}

	/// <summary>
	/// Gets or sets a value indicating whether it's possible to change type of data.
	/// </summary>
	protected bool AllowChangeDataType
	{
		get;
		set;
	}

	public POCLineToolView(DataCacheTool dataCacheTool)
		: base(dataCacheTool)
	{
		// The tool must be a POCLineDataCacheTool. With any other type the cast gives null and the
		// next line throws NullReferenceException.
		pocDataCacheTool = dataCacheTool as POCLineDataCacheTool;
		// Every parameter change made through the menus comes back here and refreshes the menu
		// label texts.
		pocDataCacheTool.DisplayedParametersChanged += PocDataCacheTool_DisplayedParametersChanged;
		AllowChangeRange = true;
		AllowChangeDataType = true;
		botHostingMenu = new HostingObject
		{
			InitItems = BotHostingMenu_InitItems
		};
		calculateHostingMenu = new HostingObject
		{
			InitItems = CalculateHostingMenu_InitItems
		};
	}

	/// <inheritdoc />
	public override void Draw(Graphics gr, ChartWindow ww, ChartRendererDrawingAdvancedParams param)
	{
		base.Draw(gr, ww, param);
		if (chart == null)
		{
			// The chart is only known once drawing starts, so mouse subscription and the first
			// label update happen once, on the first Draw.
			chart = param.EvnorixChart;
			SubscribeMouseEvents(chart);
			UpdateMenuLabelText();
		}
		POCLineDataCacheTool pOCLineDataCacheTool = dataCacheTool as POCLineDataCacheTool;
		// The second POC line is drawn only when it is enabled and has a price. The two checks
		// below can still suppress it.
		if (pOCLineDataCacheTool != null && pOCLineDataCacheTool.ShowPOC2 && !double.IsNaN(pOCLineDataCacheTool.POC2Price))
		{
			bool flag = true;
			// Suppresses POC2 when its value falls too far below the main POC. For example,
			// POCValue 1000 and POC2Value 850 give a 15% deviation, so with a maximum of 10 it is
			// hidden. A maximum of 0 disables this check.
			if (flag && pOCLineDataCacheTool.MaximumAllowedDeviationFromPOCPercent > 0 && 100.0 - pOCLineDataCacheTool.POC2Value / pOCLineDataCacheTool.POCValue * 100.0 > (double)pOCLineDataCacheTool.MaximumAllowedDeviationFromPOCPercent)
			{
				flag = false;
			}
			// Suppresses POC2 when it sits too close to the main POC in ticks. For example, 100.00
			// against 99.75 with tick size 0.25 is 1 tick, so with a minimum of 3 it is hidden.
			// The check runs only for minimums above 1.
			if (flag && pOCLineDataCacheTool.MinimumDeviationPOCTicks > 1 && (double)Math.Abs(pOCLineDataCacheTool.POCPrice - pOCLineDataCacheTool.POC2Price) / chart.Model.CurrentSymbolTickSize < (double)pOCLineDataCacheTool.MinimumDeviationPOCTicks)
			{
				flag = false;
			}
			if (flag)
			{
				int screenY = (int)Math.Round(ww.PointsConverter.GetScreenY(pOCLineDataCacheTool.POC2Price));
				// The line runs from the first point's x to the right edge. LeftRay additionally
				// extends it as a double ray.
				DrawingRayType rayType = pOCLineDataCacheTool.LeftRay ? DrawingRayType.DoubleRay : DrawingRayType.NoRay;
				DrawLineWithRay(gr, ww, screenPoints[0][0], screenY, ww.ClientRectangle.Right, screenY, rayType, pOCLineDataCacheTool.poc2Pen, pOCLineDataCacheTool.poc2Pen, highlight: false, dataCacheTool.PenHalo);
				string text = chart.Model.Symbol.FormatPrice(pOCLineDataCacheTool.POC2Price) + LangGen.qf.낭냔() + VolumeProfileUtils.FormatValue(pOCLineDataCacheTool.POC2Value, pOCLineDataCacheTool.Field, chart.Model.Symbol, chart.FormattedValueProvider);
				// Computes where the price and value label sits, using the same billet position,
				// ray type and font settings as the main line.
				CalculatePosForBillet(gr, ww, ww.ClientRectangle, pOCLineDataCacheTool.BilletPosition, text, pOCLineDataCacheTool.RayType, pOCLineDataCacheTool.Font, screenPoints[0][0], screenY, 0, floatingRightDeltaX, out var screenX, out var screenY2);
				DrawBilletWithText(gr, text, pOCLineDataCacheTool.Font, new Point(screenX, screenY2), fontColor: default(Color));
			}
		}
		// The menus are anchored 10 px from the window's left edge. When the line has no left ray
		// they start at the line's own x instead, and nothing is drawn once that x is past the
		// right edge.
		int num = ww.ClientRectangle.Left + 10;
		HorizontalLineDataCacheTool horizontalLineDataCacheTool = dataCacheTool as HorizontalLineDataCacheTool;
		if (horizontalLineDataCacheTool != null && !horizontalLineDataCacheTool.LeftRay)
		{
			num = screenPoints[0][0];
		}
		if (num >= ww.ClientRectangle.Right)
		{
			return;
		}
		if (AllowChangeDataType)
		{
			botHostingMenu.Draw(gr, num, screenPoints[0][1] + 10);
		}
		if (AllowChangeRange)
		{
			// The calculate menu is placed 5 px to the right of the bot menu's rectangle, so it
			// depends on that rectangle from the bot menu's last draw.
			calculateHostingMenu.Draw(gr, botHostingMenu.ClientRectangle.Right + 5, botHostingMenu.ClientRectangle.Y);
		}
	}

	private void SubscribeMouseEvents(Chart ch)
	{
		if (chart != null)
		{
			chart.MouseClick += Chart_MouseClick;
			chart.MouseMove += Chart_MouseMove;
			chart.MouseDown += Chart_MouseDown;
		}
	}

	private void UnsubscribeMouseEvents(Chart ch)
	{
		if (chart != null)
		{
			chart.MouseClick -= Chart_MouseClick;
			chart.MouseMove -= Chart_MouseMove;
			chart.MouseDown -= Chart_MouseDown;
		}
	}

	private void Chart_MouseMove(object sender, ChartMouseNativeEventArgs args)
	{
		// Mouse input reaches the menus only while the tool is visible and its symbol equals the
		// chart instrument, because IsThisObjectAtChart returns true in every other case.
		if (!IsThisObjectAtChart())
		{
			if (AllowChangeDataType)
			{
				botHostingMenu.ProcessMouseMove(args);
			}
			if (AllowChangeRange)
			{
				calculateHostingMenu.ProcessMouseMove(args);
			}
		}
	}

	private void Chart_MouseDown(object sender, ChartMouseNativeEventArgs args)
	{
		if (!IsThisObjectAtChart())
		{
			if (AllowChangeDataType)
			{
				botHostingMenu.ProcessMouseDown(args);
			}
			if (AllowChangeRange)
			{
				calculateHostingMenu.ProcessMouseDown(args);
			}
		}
	}

	private void Chart_MouseClick(object sender, ChartMouseNativeEventArgs args)
	{
		if (!IsThisObjectAtChart())
		{
			if (AllowChangeDataType)
			{
				botHostingMenu.ProcessMouseUp(args);
			}
			if (AllowChangeRange)
			{
				calculateHostingMenu.ProcessMouseUp(args);
			}
		}
	}

	private bool IsThisObjectAtChart()
	{
		if (!dataCacheTool.IsHidden)
		{
			// Returns true when the tool has no symbol or its symbol differs from the chart
			// instrument. A hidden tool also yields true, at the line below.
			return dataCacheTool?.Symbol == null || !dataCacheTool.Symbol.Equals(chart.Instrument);
		}
		return true;
	}

	/// <inheritdoc />
	public override void OnThemeChanged()
	{
		base.OnThemeChanged();
		botHostingMenu.ThemeChanged();
		calculateHostingMenu.ThemeChanged();
	}

	/// <summary>
	/// Updates current label text information.
	/// </summary>
	private void UpdateMenuLabelText()
	{
		if (chart == null)
		{
			return;
		}
		// The bot menu label names the currently selected field, localized for the symbol's volume
		// type.
		botHostingMenu.Text = VolumeProfileUtils.GetLocalized(pocDataCacheTool.Field, chart.Model.Symbol.VolumeType);
		try
		{
			// Until any loading has been started, the calculate menu shows a fixed text instead of
			// a range.
			if (!pocDataCacheTool.LoadingTaskWasInitiazed)
			{
				calculateHostingMenu.Text = LangGen.qf.냋낮();
				return;
			}
			string key = null;
			// Each preset range is refreshed before the comparison, so a rolling preset can still
			// match the current Range.
			foreach (KeyValuePair<string, DateTimeRange> item in POCLineDataCacheTool.GetTimeRanges())
			{
				item.Value.Update();
				if (item.Value == pocDataCacheTool.Range)
				{
					key = item.Key;
					break;
				}
			}
			if (string.IsNullOrEmpty(key))
			{
				// When no preset matches, the label shows the range's From and To in the selected
				// time zone, joined by a separator string.
				calculateHostingMenu.Text = string.Format(LangGen.qf.낟낿(), pocDataCacheTool.Range.From.ToSelectedTimeZone()) + LangGen.qf.낭냔() + string.Format(LangGen.qf.낟낿(), pocDataCacheTool.Range.To.ToSelectedTimeZone());
			}
			else
			{
				calculateHostingMenu.Text = key;
			}
		}
		catch
		{
		}
	}

	/// <summary>
	/// Calls when Bot view menu needs to init them items.
	/// </summary>
	private List<NativeMenuItem> BotHostingMenu_InitItems()
	{
		if (chart == null)
		{
			return new List<NativeMenuItem>();
		}
		// Builds one checkable item per known volume analysis field. The item for the current
		// field is checked.
		return POCLineDataCacheTool.knownVolumeAnalysisFields.Select(CreateFieldMenuItem).ToList();
	}

	/// <summary>
	/// Calls when Calculate menu needs to init them items.
	/// </summary>
	private List<NativeMenuItem> CalculateHostingMenu_InitItems()
	{
		if (chart == null || chart.Model.Symbol == null)
		{
			return new List<NativeMenuItem>();
		}
		List<NativeMenuItem> list = new List<NativeMenuItem>();
		foreach (KeyValuePair<string, DateTimeRange> item in POCLineDataCacheTool.GetTimeRanges())
		{
			list.Add(new NativeMenuItem
			{
				Text = loc._(item.Key, null, LangGen.qf.낟낒()),
				Checked = (pocDataCacheTool.Range == item.Value && pocDataCacheTool.LoadingTaskWasInitiazed),
				IsCheckable = true,
				Action = delegate
				{
					pocDataCacheTool.Range = item.Value;
					// Reloads with reload and forceReload both false. The notification on the next
					// line then updates the menu labels.
					pocDataCacheTool.ReloadData(chart.Model.SessionsContainer, reload: false, forceReload: false, chart.Model.CurrentTimeZone);
					pocDataCacheTool.CallDisplayedParametersChanged();
				}
			});
		}
		list.Add(new NativeMenuSeparator());
		list.Add(new NativeMenuItem
		{
			Text = loc._(LangGen.qf.넌낺(), null, LangGen.qf.낟낒()),
			Checked = false,
			IsCheckable = true,
			Action = delegate
			{
				// Opens the date picker plugin just below the line, near the main window's left
				// edge. Its callback applies the chosen range in the same way as the preset items.
				Point point = chart.PointToScreen(chart.MainWindow.ClientRectangle.Left + 10, screenPoints[0][1] + 10);
				Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
				{
					Name = LangGen.qf.날냻(),
					Parameters = new PluginParameters().Add(LangGen.qf.낡(), new Point(point.X, point.Y)).Add(LangGen.qf.낽(), new DatePickerParams
					{
						Callback = delegate(DatePickerParams x)
						{
							pocDataCacheTool.Range = x.RangeSelector;
							pocDataCacheTool.ReloadData(chart.Model.SessionsContainer, reload: false, forceReload: false, chart.Model.CurrentTimeZone);
							pocDataCacheTool.CallDisplayedParametersChanged();
						},
						Format = DatePickerPluginFormat.DateTime,
						RangeSelector = pocDataCacheTool.Range,
						Ranges = POCLineDataCacheTool.GetTimeRanges()
					})
				});
			}
		});
		Symbol symbol = chart.Model.Symbol;
		if (POCLineDataCacheTool.IsQuarterlyFuture(symbol))
		{
			List<NativeMenuItem> list2 = new List<NativeMenuItem>();
			// Quarters are built backwards from three months before expiration. Each pass covers
			// from+1 day to the current boundary, then steps the boundary back three months.
			DateTime dateTime = symbol.ExpirationDate.AddMonths(-3);
			dateTime = POCLineDataCacheTool.SetNewYorkTime(dateTime);
			// For example, with expiration on March 15 the first pass gives Sep 16–Dec 15, and the
			// later passes give Jun 16–Sep 15 and so on. The exact times depend on SetNewYorkTime.
			for (int i = 1; i <= 4; i++)
			{
				DateTime from = dateTime.AddMonths(-3);
				from = POCLineDataCacheTool.SetNewYorkTime(from);
				DateTime to = dateTime;
				list2.Add(new NativeMenuItem
				{
					Text = $"{dateTime.ToString(LangGen.qf.낟낭())}{LangGen.qf.냯()}{from.AddDays(1.0).ToShortDateString()}{LangGen.qf.낭냔()}{to.ToShortDateString()}{LangGen.qf.냬()}",
					Action = delegate
					{
						pocDataCacheTool.Range = new DateTimeRange(from.AddDays(1.0), to);
						pocDataCacheTool.ReloadData(chart.Model.SessionsContainer, reload: false, forceReload: false, chart.Model.CurrentTimeZone);
						pocDataCacheTool.CallDisplayedParametersChanged();
					}
				});
				dateTime = from;
				// After the first pass, an item for the current quarter (Dec 16 to expiration in
				// the example) and a separator are inserted at the top. The submenu therefore
				// holds five ranges.
				if (i == 1)
				{
					list2.Insert(0, new NativeMenuSeparator());
					list2.Insert(0, new NativeMenuItem
					{
						Text = $"{symbol.ExpirationDate.ToString(LangGen.qf.낟낭())}{LangGen.qf.냯()}{to.AddDays(1.0).ToShortDateString()}{LangGen.qf.낭냔()}{symbol.ExpirationDate.ToShortDateString()}{LangGen.qf.냬()}",
						Action = delegate
						{
							// Truncates the expiration to whole minutes through integer division
							// of ticks and marks it as UTC. For example, 16:59:30 becomes
							// 16:59:00.
							DateTime expirationDate = new DateTime((int)(symbol.ExpirationDate.Ticks / TimeSpan.FromMinutes(1.0).Ticks) * TimeSpan.FromMinutes(1.0).Ticks, DateTimeKind.Utc);
							pocDataCacheTool.Range = new DateTimeRange(to.AddDays(1.0), expirationDate);
							pocDataCacheTool.ReloadData(chart.Model.SessionsContainer, reload: false, forceReload: false, chart.Model.CurrentTimeZone);
							pocDataCacheTool.CallDisplayedParametersChanged();
						}
					});
				}
			}
			list.Add(new NativeMenuItem
			{
				Text = loc._(LangGen.qf.낟넌(), null, LangGen.qf.낟낒()),
				Items = list2
			});
		}
		return list;
	}

	/// <inheritdoc />
	public override void Dispose()
	{
		// Detaches the mouse handlers attached in the first Draw, so the chart no longer calls
		// into this view.
		UnsubscribeMouseEvents(chart);
		base.Dispose();
	}

	/// <summary>
	/// Prepares text to display it on screen.
	/// </summary>
	protected override string PrepareText(ChartWindow ww, ChartRendererDrawingAdvancedParams param, HorizontalLineDataCacheTool cacheTool)
	{
		if (pocDataCacheTool == null)
		{
			return string.Empty;
		}
		// No text is shown before loading starts. While loading is in progress, a fixed loading
		// text is shown.
		if (!pocDataCacheTool.LoadingTaskWasInitiazed)
		{
			return string.Empty;
		}
		if (pocDataCacheTool.LoadingTaskInProcess)
		{
			return LangGen.qf.냣냗();
		}
		// double.MinValue marks a POC value that is not available, and a fixed text replaces the
		// formatted value in that case.
		string text = ((double.MinValue == pocDataCacheTool.POCValue) ? LangGen.qf.냼나() : VolumeProfileUtils.FormatValue(pocDataCacheTool.POCValue, pocDataCacheTool.Field, chart.Model.Symbol, chart.FormattedValueProvider));
		// The optional line label is prefixed with a separator, followed by the formatted POC
		// price and value.
		return (string.IsNullOrEmpty(pocDataCacheTool.LineLabel) ? string.Empty : (pocDataCacheTool.LineLabel + LangGen.qf.냝())) + chart.Model.Symbol.FormatPrice(pocDataCacheTool.POCPrice) + LangGen.qf.낭냔() + text;
	}

	/// <inheritdoc />
	public override void TickAsync()
	{
		base.TickAsync();
		if (chart != null && pocDataCacheTool.LoadingTaskWasInitiazed)
		{
			// Remembers From before Update so the code can detect that a rolling range has moved.
			DateTime from = pocDataCacheTool.Range.From;
			pocDataCacheTool.Range.Update();
			// Reloads only once the new From has been reached and it has moved by more than one
			// minute. For example, a session range whose From jumps from yesterday 09:30 to today
			// 09:30 triggers a reload.
			if (pocDataCacheTool.Range != null && Core.Instance.TimeUtils.DateTimeUtcNow >= pocDataCacheTool.Range.From && Math.Abs((pocDataCacheTool.Range.From - from).TotalMinutes) > 1.0)
			{
				pocDataCacheTool.Range.Update();
				pocDataCacheTool.ReloadData(chart.Model.SessionsContainer, reload: false, forceReload: false, chart.Model.CurrentTimeZone);
			}
		}
		pocDataCacheTool?.TickAsync();
	}

	/// <summary>
	/// Calls when data for timer cache tool is invalid.
	/// </summary>
	/// <param name="reload"></param>
	/// <param name="forceReload"></param>
	/// <param name="sessionContainer"></param>
	/// <param name="currentTimeZone"></param>
	public void ReloadData(bool reload, bool forceReload, ISessionsContainer sessionContainer, TradingPlatform.BusinessLayer.TimeZone currentTimeZone)
	{
		// The public signature puts reload first, and this line forwards the arguments in the
		// cache tool's order.
		pocDataCacheTool?.ReloadData(sessionContainer, reload, forceReload, currentTimeZone);
	}

	/// <inheritdoc />
	public override void ProcessNewPosition(ChartWindow window, double x, double y, ChartCashItemSeries cashItemSeries = null)
	{
		if (dataCacheTool != null && screenPoints != null && screenPoints.Length >= 1)
		{
			// The y from the caller is replaced by the line's current screen y. This call
			// therefore never moves the line vertically; it stores that y in ScreenY before the
			// base class runs.
			y = screenPoints[0][1];
			dataCacheTool.ScreenY = (int)y;
		}
		base.ProcessNewPosition(window, x, y, cashItemSeries);
	}

	/// <summary>
	/// Calls when displayed cache tool parameters changed.
	/// </summary>
	private void PocDataCacheTool_DisplayedParametersChanged()
	{
		UpdateMenuLabelText();
	}

	/// <summary>
	/// Helper method to create menu item.
	/// </summary>
	/// <param name="field"></param>
	private NativeMenuItem CreateFieldMenuItem(VolumeAnalysisField field)
	{
		// Choosing a field only recaches values from data already loaded, with no reload. It then
		// raises the parameters-changed notification so the labels update.
		return new NativeMenuItem
		{
			Text = VolumeProfileUtils.GetLocalized(field, chart.Model.Symbol.VolumeType),
			IsCheckable = true,
			Checked = field == pocDataCacheTool.Field,
			Action = delegate
			{
				pocDataCacheTool.Field = field;
				pocDataCacheTool.RecacheValues();
				pocDataCacheTool.CallDisplayedParametersChanged();
			}
		};
	}
}
