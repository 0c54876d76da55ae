/*
 * Draws an options-analysis diagram on an XY chart: the main window holds a time-value line, an
 * intrinsic-value line and five dashed volatility lines, all scaled by one shared multiline
 * scaler, and an overlay window has its own left-hand scale. The constructor builds every renderer
 * once, and UpdateSeries and UpdateOverlaySeries later swap in data, recompute the X range and
 * mark the background dirty so it is redrawn. Pan and zoom handlers apply each change to the main
 * window first and then to the analyzer overlay, so the two stay aligned. On each mouse move,
 * UpdateInfoWindow raises OnCalculateOptionInfoWindow with the price under the cursor and copies
 * the strings handlers return into a small info box, which DrawBitmap paints at the top-left of
 * the client area.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.BusinessLayer.Utils;
using static TradingPlatform.PresentationLayer.Plugins.Resources;
using TradingPlatform.PresentationLayer.Renderers.Chart;

namespace TradingPlatform.PresentationLayer.Plugins.Renderers.OptionsAnalyserChart;

public class OptionsAnalyserChart : XYAxlesChart
{
	private const string DeltaName = "Delta";

	private const string GammaName = "Gamma";

	private const string ThetaName = "Theta";

	private const string VegaName = "Vega";

	private const string RhoName = "Rho";

	private const string TimeValueName = "Time value";

	private const string InnerValueName = "Inner value";

	public EvnorixBasePriceLineRenderer BasePriceRenderer { get; private set; }

	public DiagramZeroYRenderer ZeroYRenderer { get; private set; }

	public EvnorixStyledLineRenderer IntrinsicRenderer { get; private set; }

	public EvnorixStyledLineRenderer TimeLineRenderer { get; private set; }

	public IList<EvnorixStyledLineRenderer> VolatilityRenderers { get; private set; }

	/// <summary>
	/// Cleared at the start of every UpdateSeries and set when series 0, 1 or 2 has points; it
	/// gates the info box and HasCorrectData.
	/// </summary>
	private bool hasData;

	public new EvnorixChartDiagramWindow DiagramWindow => (EvnorixChartDiagramWindow)base.MainWindow;

	public bool needResetScales;
	public ChartTypeModel OverlayType;
	private EvnorixChartAnalyzerOverlay analyzerOverlay;
	private EvnorixDiagramOverlayRenderer overlayRenderer;
	private ChartNumberVerticalScaleRenderer overlayScaleRenderer;
	private SimpleInfoWindowRenderer infoWindowRenderer;
	private EvnorixChartAnalyzerDeviationScaleRenderer deviationScaleRenderer;
	private string infoText;

	/// <summary>
	/// Write-only colour setters forward to the info box item with the matching key and do nothing
	/// until infoWindowRenderer exists, which happens at the very end of the constructor.
	/// </summary>
	public Color DeltaColor
	{
		set
		{
			if (infoWindowRenderer != null)
			{
				infoWindowRenderer.SetValueColor(Localization.DeltaLocalizationKey, value);
			}
		}
	}

	public Color GammaColor
	{
		set
		{
			if (infoWindowRenderer != null)
			{
				infoWindowRenderer.SetValueColor(Localization.GammaLocalizationKey, value);
			}
		}
	}

	public Color ThetaColor
	{
		set
		{
			if (infoWindowRenderer != null)
			{
				infoWindowRenderer.SetValueColor(Localization.ThetaLocalizationKey, value);
			}
		}
	}

	public Color VegaColor
	{
		set
		{
			if (infoWindowRenderer != null)
			{
				infoWindowRenderer.SetValueColor(Localization.VegaLocalizationKey, value);
			}
		}
	}

	public Color RhoColor
	{
		set
		{
			if (infoWindowRenderer != null)
			{
				infoWindowRenderer.SetValueColor(Localization.RhoLocalizationKey, value);
			}
		}
	}

	public Color PnLColor
	{
		set
		{
			if (infoWindowRenderer != null)
			{
				infoWindowRenderer.SetValueColor(Localization.PnLLocalizationKey, value);
			}
		}
	}

	/// <summary>
	/// Uses the Localization.InnerValue key, the same key the intrinsic item is created with and
	/// filled by in UpdateInfoWindow.
	/// </summary>
	public Color IntristicColor
	{
		set
		{
			if (infoWindowRenderer != null)
			{
				infoWindowRenderer.SetValueColor(Localization.InnerValue, value);
			}
		}
	}

	/// <summary>
	/// Showing the overlay binds the left scale to the overlay window and hiding it binds the scale
	/// back to the main window; the crosshair's overlay converter follows the scale so its readout
	/// matches the axis on screen.
	/// </summary>
	public bool OverlayVisible
	{
		get
		{
			return overlayRenderer.Visible;
		}
		set
		{
			overlayRenderer.Visible = value;
			if (overlayRenderer.Visible)
			{
				overlayScaleRenderer.Window = overlayRenderer.OverlayWindow;
			}
			else
			{
				overlayScaleRenderer.Window = base.MainWindow;
			}
			if (crosshair != null)
			{
				crosshair.OverlayConverter = overlayScaleRenderer.Window.PointsConverter;
			}
		}
	}

	public void AutoFitOverlayWindow()
	{
		// Fits the overlay without a full reset, resets the analyzer overlay's scales, then forces
		// a redraw through the dirty background.
		overlayRenderer?.OverlayWindow?.AutoFit(reset: false);
		analyzerOverlay?.ResetScales();
		bg.IsDirty = true;
	}

	public EvnorixChartAnalyzerDeviationScaleRenderer DeviationScaleRenderer
	{
		get
		{
			return deviationScaleRenderer;
		}
		private set
		{
			deviationScaleRenderer = value;
		}
	}

	public override int YPrecision
	{
		get
		{
			return base.YPrecision;
		}
		// The requested precision is widened against the main window's visible Y range before it
		// is stored.
		set
		{
			int num = value;
			AdjustPrecision(ref num, base.MainWindow);
			base.YPrecision = num;
		}
	}

	/// <summary>
	/// Write-only: the precision is checked against whichever window the left scale currently
	/// reads, and the resulting format string goes to the crosshair and the scale settings rather
	/// than being stored here.
	/// </summary>
	public int YOverlayPrecision
	{
		set
		{
			int num = value;
			AdjustPrecision(ref num, overlayScaleRenderer.Window);
			string text = FormatStringGenerator.GetFormatWithPrecision(num);
			if (crosshair != null)
			{
				crosshair.yOverlayPrecisionStringFormat = text;
			}
			if (scaleSettings != null)
			{
				scaleSettings.StringFormatOverlayY = text;
			}
		}
	}

	/// <summary>
	/// Series index 0 feeds the scaler, 1 is time value, 2 is intrinsic value and 3 to 7 are
	/// volatility lines; missing indices get empty EvnorixChartXYSeries so every renderer exists
	/// even with a short list.
	/// </summary>
	public OptionsAnalyserChart(INativeWindow window, List<ChartBaseSeries> series)
		: base(window, null)
	{
		base.MainWindow.IsMainWindow = true;
		yscale.ChartScaler = new ChartMultilineScaler(series);
		yscale.Window = base.MainWindow;
		yscale.Docking = DockStyle.Right;
		crosshair.YPlateDock = DockStyle.Right;
		// Replaces autoscale with visible zoom and scroller controls; the two title renderers are
		// removed here and disposed further down.
		windowsContainer.Renderers.Remove(autoscaleRenderer);
		ChartZoomRenderer chartZoomRenderer = windowsContainer.zoomRenderer;
		chartZoomRenderer.Visible = true;
		windowsContainer.Renderers.Add(chartZoomRenderer);
		ChartScrollerRenderer chartScrollerRenderer = windowsContainer.scrollerRenderer;
		chartScrollerRenderer.Visible = true;
		windowsContainer.Renderers.Add(chartScrollerRenderer);
		windowsContainer.Renderers.Remove(leftTitle);
		windowsContainer.Renderers.Remove(bottomTitle);
		overlayScaleRenderer = new ChartNumberVerticalScaleOverlayRenderer(scaleSettings);
		overlayScaleRenderer.Docking = DockStyle.Left;
		// The left overlay scale has a fixed 25-pixel width and shares the main Y scaler created
		// above.
		overlayScaleRenderer.Size = new Size(25, 0);
		overlayScaleRenderer.ChartScaler = yscale.ChartScaler;
		windowsContainer.Renderers.Add(overlayScaleRenderer);
		analyzerOverlay = new EvnorixChartAnalyzerOverlay(overlayScaleRenderer);
		overlayRenderer = new EvnorixDiagramOverlayRenderer();
		overlayRenderer.OverlayWindow = analyzerOverlay.OverlayWindow;
		// Placed first in the main window's renderer list, ahead of the lines added below; the
		// deviation scale inserted later at index 0 then comes before it.
		base.MainWindow.Renderers.Insert(0, overlayRenderer);
		crosshair.OverlayConverter = analyzerOverlay.OverlayWindow.PointsConverter;
		// Keeps the overlay's layout matched to the main window rectangle after every container
		// resize.
		windowsContainer.AfterResizeWindows += OnAfterResizeWindows;
		leftTitle.Dispose();
		bottomTitle.Dispose();
		BasePriceRenderer = new EvnorixBasePriceLineRenderer();
		base.MainWindow.Renderers.Add(BasePriceRenderer);
		ZeroYRenderer = new DiagramZeroYRenderer();
		base.MainWindow.Renderers.Add(ZeroYRenderer);
		TimeLineRenderer = CreateLine((series.Count > 1) ? series[1] : new EvnorixChartXYSeries());
		base.MainWindow.Renderers.Add(TimeLineRenderer);
		IntrinsicRenderer = CreateLine((series.Count > 2) ? series[2] : new EvnorixChartXYSeries());
		base.MainWindow.Renderers.Add(IntrinsicRenderer);
		VolatilityRenderers = new List<EvnorixStyledLineRenderer>();
		for (int i = 0; i < 5; i++)
		{
			EvnorixStyledLineRenderer obj = CreateLine((series.Count > 3 + i) ? series[3 + i] : new EvnorixChartXYSeries());
			VolatilityRenderers.Add(obj);
			base.MainWindow.Renderers.Add(obj);
		}
		DeviationScaleRenderer = new EvnorixChartAnalyzerDeviationScaleRenderer();
		base.MainWindow.Renderers.Insert(0, DeviationScaleRenderer);
		needResetScales = true;
		// Item keys here are the same keys that UpdateInfoWindow and the colour setters use, and
		// the list order fixes the order of rows in the box.
		List<SimpleInfoWindowItem> list = new List<SimpleInfoWindowItem>
		{
			new SimpleInfoWindowItem(Localization.PnLLocalizationKey)
			{
				Label = loc._(Localization.PnLLocalization, null, Localization.DurationLocalization)
			},
			new SimpleInfoWindowItem(Localization.InnerValue)
			{
				Label = loc._(Localization.InnerLocalization, null, Localization.DurationLocalization)
			},
			new SimpleInfoWindowItem(Localization.DeltaLocalizationKey)
			{
				Label = loc._(Localization.DeltaLocalization, null, Localization.DurationLocalization)
			},
			new SimpleInfoWindowItem(Localization.GammaLocalizationKey)
			{
				Label = loc._(Localization.GammaLocalization, null, Localization.DurationLocalization)
			},
			new SimpleInfoWindowItem(Localization.ThetaLocalizationKey)
			{
				Label = loc._(Localization.ThetaLocalization, null, Localization.DurationLocalization)
			},
			new SimpleInfoWindowItem(Localization.VegaLocalizationKey)
			{
				Label = loc._(Localization.VegaLocalization, null, Localization.DurationLocalization)
			},
			new SimpleInfoWindowItem(Localization.RhoLocalizationKey)
			{
				Label = loc._(Localization.RhoLocalization, null, Localization.DurationLocalization)
			}
		};
		// Hard-coded default colours; OnThemeChanged later replaces them with the selected theme's
		// colours.
		infoWindowRenderer = new SimpleInfoWindowRenderer(list)
		{
			ItemDefaultLabelColor = Color.FromArgb(83, 92, 101),
			ItemDefaultValueColor = Color.FromArgb(0, 86, 108),
			ItemLeftPadding = 5,
			ItemRightPadding = 5,
			Height = 20,
			Font = TradingPlatform.PresentationLayer.Plugins.Resources.Fonts.UbuntuMedium8,
			BackgroundColor = Color.FromArgb(14, 28, 40),
			BorderColor = Color.FromArgb(14, 28, 40)
		};
	}

	private void OnAfterResizeWindows()
	{
		analyzerOverlay.LayoutWindow(base.MainWindow.Rectangle);
	}

	/// <summary>
	/// The main window is built as EvnorixChartDiagramWindow, which is what makes the cast in the
	/// DiagramWindow property valid.
	/// </summary>
	protected override ChartWindow ChartWindowFactory(ChartPriceScaleRenderer priceScaleRenderer, ChartToolRenderer toolsRenderer)
	{
		return new EvnorixChartDiagramWindow(priceScaleRenderer, toolsRenderer);
	}

	protected override ChartScrollerRenderer ChartScrollerRendererFactory(IScrollableChart chart, IModifierKeys modifiersKey)
	{
		return new EvnorixDiagramScrollerRenderer(chart, modifiersKey, timeScaleRendererSettings);
	}

	protected override IPointsConverter PointsCoverterFactory(ISeries series)
	{
		// Every series gets an XY converter bound to the diagram window, so X is a data value
		// rather than a bar index.
		return new PointsCoverterXY(DiagramWindow);
	}

	protected override ChartNumberHorizontalScaleRenderer TimeRendererFactory(ChartNumberScaleRendererSettings settings)
	{
		// The horizontal numeric scale reads from the main window.
		return new ChartNumberHorizontalScaleRenderer(settings)
		{
			Window = base.MainWindow
		};
	}

	protected override void InitWindows()
	{
		base.InitWindows();
	}

	/// <summary>
	/// Expects at least 8 series: index 0 drives the scaler, 1 is time value, 2 is intrinsic value,
	/// and 3..7 are the five volatility lines. Indices 1..7 must be EvnorixChartXYSeries because of
	/// the casts. A null list leaves the old renderers in place but marks the chart as having no
	/// data.
	/// </summary>
	public void UpdateSeries(List<ChartBaseSeries> series)
	{
		hasData = false;
		if (series == null)
		{
			return;
		}
		// The X range is recomputed from the new data before the scaler is replaced.
		UpdateXRange(DiagramWindow, series);
		// One new scaler is shared by the time, intrinsic and volatility lines assigned below.
		yscale.ChartScaler = new ChartMultilineScaler(series);
		// Only series 0, 1 and 2 decide whether the chart has data; volatility lines never do.
		hasData |= series[0].Count > 0;
		TimeLineRenderer.Series = series[1];
		TimeLineRenderer.ChartScaler = yscale.ChartScaler;
		TimeLineRenderer.ColorStyleWidth = new ColorStyleWidth(((EvnorixChartXYSeries)series[1]).color, LineStyle.Solid, 2);
		hasData |= series[1].Count > 0;
		IntrinsicRenderer.Series = series[2];
		IntrinsicRenderer.ChartScaler = yscale.ChartScaler;
		IntrinsicRenderer.ColorStyleWidth = new ColorStyleWidth(((EvnorixChartXYSeries)series[2]).color, LineStyle.Solid, 2);
		hasData |= series[2].Count > 0;
		for (int i = 0; i < 5; i++)
		{
			VolatilityRenderers[i].Series = series[3 + i];
			VolatilityRenderers[i].ChartScaler = yscale.ChartScaler;
			// Volatility lines are drawn dashed at 1 pixel, while the time and intrinsic lines are
			// solid at 2 pixels.
			VolatilityRenderers[i].ColorStyleWidth = new ColorStyleWidth(((EvnorixChartXYSeries)series[3 + i]).color, LineStyle.Dash, 1);
		}
		// Refreshes the info box for the current cursor position against the new data.
		UpdateInfoWindow();
		bg.IsDirty = true;
	}

	public void UpdateOverlaySeries(List<ChartBaseSeries> series)
	{
		// A null list is ignored, leaving the overlay unchanged.
		if (series != null)
		{
			UpdateXRange((EvnorixChartDiagramWindow)analyzerOverlay.OverlayWindow, series);
			analyzerOverlay.UpdateSeries(series);
			bg.IsDirty = true;
		}
	}

	protected EvnorixStyledLineRenderer CreateLine(ChartBaseSeries serie)
	{
		return new EvnorixStyledLineRenderer(serie)
		{
			ChartScaler = yscale.ChartScaler
		};
	}

	/// <summary>
	/// Total X range is the smallest first-point X and the largest last-point X over non-empty
	/// series, which relies on each series being ordered by X; if every series is empty, both ends
	/// become 0. The visible range is then clamped inside it, for example total 90..110 with
	/// visible 80..95 becomes 90..95, while visible 120..130 clamps to the inverted 120..110 and is
	/// reset to 90..110.
	/// </summary>
	private static void UpdateXRange(EvnorixChartDiagramWindow window, List<ChartBaseSeries> seriesList)
	{
		double? num = null;
		double? num2 = null;
		foreach (ChartBaseSeries item in seriesList)
		{
			if (item.Count != 0)
			{
				double value = item.GetValue(0, 0);
				if (!num.HasValue || num.Value > value)
				{
					num = value;
				}
				value = item.GetValue(item.Count - 1, 0);
				if (!num2.HasValue || num2.Value < value)
				{
					num2 = value;
				}
			}
		}
		window.FminXTotal = num.GetValueOrDefault();
		window.FmaxXTotal = num2.GetValueOrDefault();
		// A collapsed visible range, such as before any data arrived, is opened to the full range.
		if (window.FminFloatX == window.FmaxFloatX)
		{
			window.FminFloatX = window.FminXTotal;
			window.FmaxFloatX = window.FmaxXTotal;
		}
		window.FminFloatX = Math.Max(window.FminFloatX, window.FminXTotal);
		window.FmaxFloatX = Math.Min(window.FmaxFloatX, window.FmaxXTotal);
		if (window.FminFloatX > window.FmaxFloatX)
		{
			window.FminFloatX = window.FminXTotal;
			window.FmaxFloatX = window.FmaxXTotal;
		}
	}

	public override bool CheckAndSeti1(double newI1)
	{
		// Converts the data distance between newI1 and the current right edge into pixels; for
		// example, FmaxFloatX 100, newI1 105 and XScale 4 give MoveX(20). Only the main window
		// moves here.
		return base.MainWindow.MoveX((newI1 - DiagramWindow.FmaxFloatX) * base.MainWindow.XScale);
	}

	public override void ZoomIn()
	{
		base.ZoomIn();
		analyzerOverlay.ZoomIn();
	}

	public override void ZoomOut()
	{
		base.ZoomOut();
		analyzerOverlay.ZoomOut();
	}

	public override void ZoomToRectangle(Rectangle rect, Point startPoint)
	{
		base.MainWindow.ZoomToRectangle(rect);
		analyzerOverlay.ZoomToRectangle(rect);
	}

	/// <summary>
	/// Main window scales reset unless the overlay Y bit is set, and the overlay resets only when
	/// the X bit is also absent; with the overlay Y bit set, only the window under the left scale
	/// resets. AllAxis always resets both windows first.
	/// </summary>
	public void ResetScales(AxisTypes axis)
	{
		IChartScaler chartScaler = ((yscale != null) ? yscale.ChartScaler : null);
		if (axis == AxisTypes.AllAxis)
		{
			DiagramWindow.ResetScales(chartScaler);
			analyzerOverlay.ResetScales();
		}
		if ((axis & AxisTypes.AxisOverlayY) != AxisTypes.AxisOverlayY)
		{
			DiagramWindow.ResetScales(chartScaler);
			if ((axis & AxisTypes.AxisX) != AxisTypes.AxisX)
			{
				analyzerOverlay.ResetScales();
			}
		}
		else
		{
			overlayScaleRenderer.Window.ResetScales(chartScaler);
		}
	}

	public override bool ProcessMouseMove(ChartMouseNativeEventArgs e)
	{
		// The event args are kept so DrawBitmap and UpdateInfoWindow can read the cursor position
		// later.
		mouseNativeEventArgs = e;
		UpdateInfoWindow();
		if (MouseState != ChartMouseState.Moving)
		{
			e.NeedRedraw = true;
			return base.ProcessMouseMove(e);
		}
		// While dragging, X uses last minus current and Y uses current minus last, and the same
		// offsets go to both windows; updating lastMouseDownState makes the next move incremental.
		double num = lastMouseDownState.X - e.X;
		base.MainWindow.MoveX(num);
		double num2 = e.Location.Y - lastMouseDownState.Y;
		base.MainWindow.MoveY(num2);
		analyzerOverlay.Move(num, num2);
		lastMouseDownState = e.Location;
		UpdateCursor(e);
		e.NeedRedraw = true;
		return base.ProcessMouseMove(e);
	}

	/// <summary>
	/// Checked in priority order: the zoom control, then main window or X scale (all axes), then
	/// right Y scale (X and Y), then left overlay scale (overlay Y only).
	/// </summary>
	public override bool ProcessMouseDoubleClick(ChartMouseNativeEventArgs e)
	{
		if (windowsContainer.zoomRenderer.Rectangle.Contains(e.Location))
		{
			windowsContainer.zoomRenderer.ProcessMouseDoubleClick(e);
			return true;
		}
		if (base.MainWindow.Rectangle.Contains(e.Location) || xscale.Rectangle.Contains(e.Location))
		{
			ResetScales(AxisTypes.AllAxis);
			e.NeedRedraw = true;
			return true;
		}
		if (yscale.Rectangle.Contains(e.Location))
		{
			ResetScales(AxisTypes.AxisX | AxisTypes.AxisY);
			e.NeedRedraw = true;
			return true;
		}
		if (overlayScaleRenderer.Rectangle.Contains(e.Location))
		{
			ResetScales(AxisTypes.AxisOverlayY);
			e.NeedRedraw = true;
			return true;
		}
		return false;
	}

	public override bool ProcessMouseWheel(NativeMouseEventArgs e)
	{
		Rectangle clientRectangle = base.MainWindow.ClientRectangle;
		if (clientRectangle.Contains(e.Location))
		{
			// The zoom factor is the negative half-delta per client width; for example, Delta 120
			// on a 600-pixel window gives -0.1, applied around the cursor in both windows.
			double val = -((double)e.Delta / 2.0) / (double)clientRectangle.Width;
			base.MainWindow.ZoomToCursor(val, e.Location);
			analyzerOverlay.ZoomToCursor(val, e.Location);
			return true;
		}
		if (overlayScaleRenderer != null && overlayScaleRenderer.Rectangle.Contains(e.Location))
		{
			overlayScaleRenderer.ProcessMouseWheel(e);
			return true;
		}
		return base.ProcessMouseWheel(e);
	}

	public override bool HasCorrectData => hasData;

	/// <summary>
	/// Replaces the constructor's fixed info box colours with the selected theme's colours.
	/// </summary>
	public override void OnThemeChanged()
	{
		if (analyzerOverlay != null)
		{
			analyzerOverlay.ThemeChanged(true);
		}
		if (infoWindowRenderer != null)
		{
			infoWindowRenderer.ItemDefaultLabelColor = Application.Instance.Themes.SelectedTheme.SecondaryTextColor;
			infoWindowRenderer.ItemDefaultValueColor = Application.Instance.Themes.SelectedTheme.AccentColor;
			infoWindowRenderer.BackgroundColor = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;
			infoWindowRenderer.BorderColor = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;
		}
		base.OnThemeChanged();
	}

	public override void Dispose()
	{
		base.Dispose();
	}

	public override void CalculateMinMax()
	{
		base.CalculateMinMax();
		// The overlay computes its own extremes after the main chart does.
		analyzerOverlay.CalculateMinMax();
	}

	/// <summary>
	/// Reads the data Y at the bottom and top pixels; if either non-zero edge rounds to 0 at
	/// precision-1 decimals, precision becomes the larger edge magnitude |int(log10|y|)| plus 2.
	/// Example: precision 2, bottom 0.003 and top 0.2 give max(2, 0) + 2 = 4. A result of 10 or
	/// more falls back to the requested value.
	/// </summary>
	private void AdjustPrecision(ref int precision, ChartWindow window)
	{
		int num = precision;
		double dataY = window.PointsConverter.GetDataY(window.ClientRectangle.Bottom);
		double dataY2 = window.PointsConverter.GetDataY(window.ClientRectangle.Y);
		if ((dataY != 0.0 && Math.Round(dataY, Math.Max(precision - 1, 0)) == 0.0) || (dataY2 != 0.0 && Math.Round(dataY2, Math.Max(precision - 1, 0)) == 0.0))
		{
			precision = Math.Max(((dataY != 0.0) ? Math.Abs((int)Math.Log10(Math.Abs(dataY))) : precision), ((dataY2 != 0.0) ? Math.Abs((int)Math.Log10(Math.Abs(dataY2))) : precision)) + 2;
		}
		precision = ((precision >= 10) ? num : precision);
	}

	protected override void DrawBitmap(Graphics gr)
	{
		if (xscale != null && base.MainWindow != null)
		{
			// Pins the X scale to an 18-pixel strip that overlaps the main window's bottom edge by
			// one pixel.
			xscale.Rectangle = new Rectangle(base.MainWindow.ClientRectangle.X, base.MainWindow.ClientRectangle.Bottom - 1, base.MainWindow.ClientRectangle.Width, 18);
		}
		base.DrawBitmap(gr);
		// The info box is drawn only after a mouse event has been seen and only while data exists.
		if (mouseNativeEventArgs == null || !hasData)
		{
			return;
		}
		Rectangle clientRectangle = base.MainWindow.ClientRectangle;
		if (clientRectangle.Contains(mouseNativeEventArgs.Location) && MouseIn)
		{
			Rectangle rectangle = clientRectangle;
			gr.SetClip(rectangle);
			// Clipped to the client area and offset 5 pixels from its top-left corner.
			infoWindowRenderer.Draw(gr, new Point(rectangle.Left + 5, rectangle.Top + 5), rectangle);
			gr.ResetClip();
		}
	}

	private void UpdateInfoWindow()
	{
		if (!hasData || !MouseIn)
		{
			infoText = null;
			return;
		}
		try
		{
			// Price is the data X under the cursor; handlers fill the string fields of this same
			// object.
			CalculateOptionInfoWindow option = new CalculateOptionInfoWindow
			{
				Price = MainWindow.PointsConverter.GetDataX(mouseNativeEventArgs.X)
			};
			OnCalculateOptionInfoWindow?.Invoke(option);
			// Null or empty fields leave the value already shown for that item in place.
			if (!string.IsNullOrEmpty(option.PnL))
			{
				infoWindowRenderer.SetValue(Localization.PnLLocalizationKey, option.PnL);
			}
			if (!string.IsNullOrEmpty(option.Intrinstric))
			{
				infoWindowRenderer.SetValue(Localization.InnerValue, option.Intrinstric);
			}
			if (!string.IsNullOrEmpty(option.Delta))
			{
				infoWindowRenderer.SetValue(Localization.DeltaLocalizationKey, option.Delta);
			}
			if (!string.IsNullOrEmpty(option.Gamma))
			{
				infoWindowRenderer.SetValue(Localization.GammaLocalizationKey, option.Gamma);
			}
			if (!string.IsNullOrEmpty(option.Theta))
			{
				infoWindowRenderer.SetValue(Localization.ThetaLocalizationKey, option.Theta);
			}
			if (!string.IsNullOrEmpty(option.Vega))
			{
				infoWindowRenderer.SetValue(Localization.VegaLocalizationKey, option.Vega);
			}
			if (!string.IsNullOrEmpty(option.Rhoo))
			{
				infoWindowRenderer.SetValue(Localization.RhoLocalizationKey, option.Rhoo);
			}
		}
		catch
		{
			infoText = null;
		}
	}

	public override void ProcessMouseLeave(NativeMouseEventArgs e)
	{
		base.ProcessMouseLeave(e);
		// Re-evaluates the info box on leave, and the redraw lets DrawBitmap's MouseIn check hide
		// it.
		UpdateInfoWindow();
		bg.IsDirty = true;
	}

	/// <summary>
	/// Handlers run synchronously, share one request object and must set its string fields before
	/// returning.
	/// </summary>
	public event Action<CalculateOptionInfoWindow> OnCalculateOptionInfoWindow;
}
