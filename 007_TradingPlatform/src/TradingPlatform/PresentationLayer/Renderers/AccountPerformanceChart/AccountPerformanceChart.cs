using System;
using System.Drawing;

using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Native;
using static TradingPlatform.PresentationLayer.Plugins.Resources;
using DrawingHelpers;

namespace TradingPlatform.PresentationLayer.Renderers.AccountPerformanceChart
{
	/// <summary>
	/// Stores settings and performs rendering of AccountPerformanceChart chart type.
	/// </summary>
	public class AccountPerformanceChart : SeriesChart
	{
		#region Fields

		/// <summary>
		/// Number of decimal places for PnL values, 2 by default. It feeds the crosshair and scale
		/// formats and the hover label in DrawBitmap.
		/// </summary>
		private int pnlPrecition = 2;
		/// <summary>
		/// Separate settings for the returns pane scale. The drawdown pane reuses scaleSettings
		/// instead. OnThemeChanged forwards theme changes to this object.
		/// </summary>
		protected ChartNumberScaleRendererSettings scaleReturnsDownSettings;
		/// <summary>
		/// Assigned in InitDrawingRenderers. The properties that forward to it have no null check,
		/// so they only work once construction has finished.
		/// </summary>
		private DrawdownRenderer drawdownRenderer;
		private TradingPlatform.PresentationLayer.Renderers.Chart.SeriesChartBalanceChangeRenderer balanceRenderer;
		/// <summary>
		/// Both pane fields are assigned in InitWindows and get their real points converters in the
		/// constructor.
		/// </summary>
		private TradingPlatform.PresentationLayer.Renderers.Chart.ChartWindow returnsWindow;
		private TradingPlatform.PresentationLayer.Renderers.Chart.ChartWindow drawdownsWindow;

		#endregion

		#region Properties

		/// <summary>
		/// Write-only. The value is dropped without notice when the crosshair is not an
		/// EvnorixDiagramCumulativePLCrossHairRenderer.
		/// </summary>
		public string CroshairLabel
		{
			set
			{
				var evnorixDiagramCumulativePLCrossHairRenderer = crosshair as TradingPlatform.PresentationLayer.Renderers.Chart.EvnorixDiagramCumulativePLCrossHairRenderer;
				if (evnorixDiagramCumulativePLCrossHairRenderer != null)
				{
					evnorixDiagramCumulativePLCrossHairRenderer.LabelText = value;
				}
			}
		}
		
		/// <summary>
		/// Forwards to the drawdown renderer, which draws this value as a dashed line in the sell
		/// color.
		/// </summary>
		public double MaximalDrawdown 
		{ 
			get {return drawdownRenderer.MaximalDrawdown;} 
			set { drawdownRenderer.MaximalDrawdown = value;}
		}
		
		/// <summary>
		/// Forwards to the drawdown renderer, which draws this value as a dashed line in the accent
		/// color.
		/// </summary>
		public double AverageDrawdown
		{ 
			get { return drawdownRenderer.AverageDrawdown;}
			set { drawdownRenderer.AverageDrawdown = value;}
		}

		/// <summary>
		/// Forwards to the balance renderer's BaseValue.
		/// </summary>
		public double StartBalance
		{
			get { return balanceRenderer.BaseValue;}
			set { balanceRenderer.BaseValue = value;}
		}

		/// <summary>
		/// Gets/sets Pnl precision for rendering
		/// </summary>
		public int PnLPrecision
		{
			get { return pnlPrecition;}
			// Rebuilds the y format for the crosshair and for scaleSettings, which the main and
			// drawdown pane scales share. Each target is skipped while it is still null.
			set
			{
				pnlPrecition = value;
				if (crosshair != null) 
				{
					crosshair.yPrecisionStringFormat = FormatStringGenerator.GetFormatWithPrecision(pnlPrecition, LocalizationKeys.KEY_CHART_PERCENT_SYMBOL);
				}
				if (scaleSettings != null)
				{
					scaleSettings.StringFormatY = FormatStringGenerator.GetFormatWithPrecision(pnlPrecition, LocalizationKeys.KEY_CHART_PERCENT_SYMBOL);
				}
			}
		}

		#endregion

		#region Constructors

		/// <summary>
		/// Inits window that contains chart.
		/// </summary>
		/// <param name="window">Window that contains chart.</param>
		/// <param name="series">Main chart series.</param>
		public AccountPerformanceChart(INativeWindow window, ChartBaseSeries series)
			: base(window, series)
		{
			// Flags the pane created by the base class as the main window.
			mainWindow.IsMainWindow = true;

			// Zooming keeps the bar under the mouse in place.
			ZoomingType = SeriesChartZoomingType.SaveHoveredBar;
			
			// The scroller is shown, the zoom control is hidden and the autoscale renderer is left
			// out of autoscaling.
			windowsContainer.scrollerRenderer.Visible = true;
			windowsContainer.zoomRenderer.Visible = false;
			autoscaleRenderer.UseInAutoScale = false;

			scaleReturnsDownSettings = new TradingPlatform.PresentationLayer.Renderers.Chart.ChartNumberScaleRendererSettings
				{ StringFormatY = FormatStringGenerator.GetFormatWithPrecision(pnlPrecition, LocalizationKeys.KEY_CHART_PERCENT_SYMBOL)};

			// The chained assignment gives the crosshair y value and the main scale the same PnL
			// format.
			crosshair.yPrecisionStringFormat = scaleSettings.StringFormatY
				= FormatStringGenerator.GetFormatWithPrecision(pnlPrecition, LocalizationKeys.KEY_CHART_PERCENT_SYMBOL);
			// The crosshair x value is formatted with zero decimal places.
			crosshair.xPrecisionStringFormat = FormatStringGenerator.GetFormatWithPrecision(0, LocalizationKeys.KEY_CHART_PERCENT_SYMBOL);

			// Four pixels per bar. The bar renderers derive their column size from this; the trace
			// in DrawdownRenderer.Draw uses 4.
			MainWindow.XScale = 4;
			// Sets the time axis to 20 pixels high while keeping its width, then lays the windows
			// out again before the container receives it as TimeRenderer.
			xscale.Size = new Size(xscale.Size.Width, 20);
			windowsContainer.LayoutWindows();
			((AccountPerformanceWindowContainer)windowsContainer).TimeRenderer = xscale;
			SetSerie(series);

			// Left scale for the main pane. Inserting it at index 0 puts it first in the pane's
			// renderer list. Storing it on the window lets OnLayout position it and
			// GetChartPriceScaleLayoutInfo measure it.
			var scale = new ChartNumberVerticalScaleRenderer(scaleSettings)
			{
				Docking = DockStyle.Left,
				Size = new Size(25, 0),
				ChartScaler = ScalerFactory(this.DiagramSeries)
			};

			mainWindow.Renderers.Insert(0, scale);
			((AccountPerformanceChartWindow)mainWindow).NumberScaleRenderer = scale;

			// The returns pane scale uses its own scaleReturnsDownSettings.
			scale = new ChartNumberVerticalScaleRenderer(scaleReturnsDownSettings)
			{
				Docking = DockStyle.Left, Size = new Size(25, 0), ChartScaler = ScalerFactory(this.DiagramSeries)
			};
			returnsWindow.Renderers.Insert(0, scale);
			((AccountPerformanceChartWindow)returnsWindow).NumberScaleRenderer = scale;
			// Replaces the placeholder PointsCoverterEmpty set in InitWindows with a converter
			// bound to this pane and the series.
			returnsWindow.PointsConverter = new PointsCoverterI1IsRight(returnsWindow, series);

			 // The drawdown pane scale shares scaleSettings with the main pane, so PnLPrecision
			 // changes reach it as well.
			 scale = new ChartNumberVerticalScaleRenderer(scaleSettings)
			{
				Docking = DockStyle.Left, Size = new Size(25, 0), ChartScaler = ScalerFactory(this.DiagramSeries)
			};
			drawdownsWindow.Renderers.Insert(0, scale);
			((AccountPerformanceChartWindow)drawdownsWindow).NumberScaleRenderer = scale;
			drawdownsWindow.PointsConverter = new PointsCoverterI1IsRight(drawdownsWindow, series);

			this.Localize();
		}
		#endregion

		#region Methods

		/// <summary>
		/// Gets context menu.
		/// </summary>
		/// <param name="e">Arguments for mouse interactions.</param>
		/// <param name="chart">Current chart.</param>
		/// <returns>Context menu.</returns>
		public override NativeContextMenu GetContextMenu(NativeMouseEventArgs e, ChartBase chart)
		{
			// An empty menu, so right-clicking offers no items.
			return new NativeContextMenu();
		}

		/// <summary>
		/// Creates new <see cref="ChartWindow"/> object.
		/// </summary>
		/// <param name="priceScaleRenderer">Price scales renderer for new window.</param>
		/// <param name="toolsRenderer">Drawing tools renderer for new window.</param>
		/// <returns>Created window.</returns>
		protected override ChartWindow ChartWindowFactory(ChartPriceScaleRenderer priceScaleRenderer, ChartToolRenderer toolsRenderer)
		{
			// The tool renderer argument is ignored and no left price scale renderer is passed.
			// The casts to AccountPerformanceChartWindow in this class depend on every pane being
			// created here.
			return new AccountPerformanceChartWindow(priceScaleRenderer, null);
		}

		/// <summary>
		/// Creates an instance of <see cref="IPointsConverter"/>.
		/// </summary>
		protected override IPointsConverter PointsCoverterFactory(ISeries series)
		{
			// Converter for the main pane only. The extra panes get theirs in the constructor.
			return new AccountPerformancePointsConverter(mainWindow, series);
		}

		/// <summary>
		/// Creates an instance of <see cref="SeriesChartWindowContainer"/> or inheritors.
		/// </summary>
		protected override SeriesChartWindowContainer WindowContainerFactory()
		{
		// The constructor later casts the container to this type to set its TimeRenderer.
		return new AccountPerformanceWindowContainer();
		}

		/// <summary>
		/// Inits drawing renderers and adds them into main window.
		/// </summary>
		protected override void InitDrawingRenderers()
		{
			// Line numbers 1, 2 and 3 choose which series value each renderer reads. Two of the
			// renderers are also kept in fields so the forwarding properties can reach them.
			mainWindow.Renderers.Add(balanceRenderer = new TradingPlatform.PresentationLayer.Renderers.Chart.SeriesChartBalanceChangeRenderer(1));
			returnsWindow.Renderers.Add(new ReturnsRenderer(2));
			drawdownsWindow.Renderers.Add(drawdownRenderer = new DrawdownRenderer(3));
		}

		/// <summary>
		/// Creates object that implements <see cref="ChartNumberHorizontalScaleRenderer"/>.
		/// </summary>
		/// <param name="settings">Current settings.</param>
		protected override ChartNumberHorizontalScaleRenderer TimeRendererFactory(ChartNumberScaleRendererSettings settings)
		{
			return new TradingPlatform.PresentationLayer.Renderers.Chart.ChartCumulativeScaleRenderer(settings);
		}
		/// <summary>
		/// Initializes window that contains chart
		/// </summary>
		protected override void InitWindows()
		{
			// The base call creates the main pane first, so the Windows order is main, returns,
			// drawdowns. Each extra pane starts with an empty converter and a height weight of 25.
			base.InitWindows();

			returnsWindow = ChartWindowFactory(null, null);
			returnsWindow.PaddingRight = 0;
			returnsWindow.PointsConverter = new PointsCoverterEmpty();
			returnsWindow.HeaderVisible = true;
			returnsWindow.HeightKoef = 25;
			windowsContainer.Windows.Add(returnsWindow);

			drawdownsWindow = ChartWindowFactory(null, null);
			drawdownsWindow.PaddingRight = 0;
			drawdownsWindow.PointsConverter = new PointsCoverterEmpty();
			drawdownsWindow.HeaderVisible = true;
			drawdownsWindow.HeightKoef = 25;
			windowsContainer.Windows.Add(drawdownsWindow);
		}

		/// <summary>
		/// Takes the largest preferred width among the number scales of all panes, visible or not,
		/// then rounds it up to a multiple of 5 with a minimum of 46. For example, widths 31 and 43
		/// give 45, which is raised to 46, while 47 gives 50. The cast requires every pane to have
		/// a NumberScaleRenderer, which the constructor supplies.
		/// </summary>
		public override ChartPriceScaleLayoutInfo GetChartPriceScaleLayoutInfo(Graphics gr)
		{
			var info = new ChartPriceScaleLayoutInfo();

			int maxPreferredWidthLeft = 0;
			for (var i = 0; i < windowsContainer.Windows.Count; i++)
			{
				int width = ((AccountPerformanceChartWindow)windowsContainer.Windows[i]).NumberScaleRenderer.GetPreferredWidth(gr, windowsContainer.Windows[i]);
				if (maxPreferredWidthLeft < width)
				{
					maxPreferredWidthLeft = width;
				}
			}
			int	preferredWidth = (int)Math.Ceiling((float)maxPreferredWidthLeft / 5) * 5;
			info.PreferredWidthScalesLeft = (preferredWidth > 46) ? preferredWidth : 46;
			return info;
		}
		
		
		/// <summary>
		/// Draws a label over the main pane after the base drawing, as long as a mouse position is
		/// known and the series has data. The label shows value 0 of the hovered bar as a date
		/// through the series formatter and value 1 as PnL at pnlPrecition decimals. An index
		/// outside the series shows the no-date text instead.
		/// </summary>
		protected override void DrawBitmap(Graphics gr)
		{
			base.DrawBitmap(gr);

			// drawing current bar date and value
			if (lastMouseEventArgs != null && DiagramSeries != null && DiagramSeries.Count > 0)
			{
				var mainWindowRect = mainWindow.ClientRectangle;
				var str = LocalizationKeys.KEY_CHART_LABEL_DATE;
				var index = (int)mainWindow.PointsConverter.GetBarIndexByScreenX(lastMouseEventArgs.X);
				if (index >= 0 && index < DiagramSeries.Count)
				{
					str += LocalizationKeys.TXT_COLON +
					       ((IChartLegendSeries)DiagramSeries).Formatter.FormatValue(0, (double)DiagramSeries.GetValue(index, 0));
					
					str += LocalizationKeys.TXT_NEWLINE_PNL +
					       DiagramSeries.GetValue(index, 1).ToString(LocalizationKeys.TXT_PNL_FORMAT + pnlPrecition.ToString());
				}
				else
				{
					str += LocalizationKeys.TXT_NO_DATE;
				}
				DrawLabel(gr, str, new Point(mainWindowRect.Left + 5, mainWindowRect.Top + 5));
				// The second label is right-aligned, so its right edge sits 5 pixels inside the
				// pane's bottom-right corner.
				DrawLabel(gr, LocalizationKeys.KEY_CHART_DETAILED_SPECIFICATION, new Point(mainWindowRect.Right - 5, mainWindowRect.Bottom - 25), NativeHorizontalAlignment.Right);
			}
		}
		/// <summary>
		/// The label box is 20 pixels wider than the measured text and 20 pixels high. With right
		/// alignment the box shifts left by its width, so startPoint becomes its right edge.
		/// </summary>
		internal static void DrawLabel(Graphics gr, string text, Point startPoint, NativeHorizontalAlignment horizontalAlignment = NativeHorizontalAlignment.Left)
		{
			var font = TradingPlatform.PresentationLayer.Plugins.Resources.Fonts.UbuntuRegular8;

			var width = (int)gr.MeasureString(text, font).Width + 20;
			var rect = new Rectangle(startPoint.X, startPoint.Y, width, 20);
			if (horizontalAlignment == NativeHorizontalAlignment.Right)
				rect.X -= width;

			using (var brush = new SolidBrush(Application.Instance.Themes.SelectedTheme.SecondaryBackColor))
			{
				gr.DrawRoundedRectangle(rect, 10, LocalizationKeys.KEY_CHART_PERCENT_SYMBOL, brush, Color.White, null, false, null, null, false, false, 2);
			}
			// Text is centered in a box 4 pixels shorter than the rounded background.
			rect.Height -= 4;

			gr.DrawString(text, font, new SolidBrush(Application.Instance.Themes.SelectedTheme.SecondaryTextColor), rect, TradingPlatform.PresentationLayer.Renderers.Chart.Utils.StringFormatCenterCenter);
		}

		#endregion

		
		public override void OnThemeChanged()
		{
			base.OnThemeChanged();
			// The base class does not know about the returns settings, so they are refreshed here.
			// The null-conditional covers the time before the constructor body assigns them.
			scaleReturnsDownSettings?.ThemeChanged(true);
		}

		/// <summary>
		/// Calls OnResize so the remaining panes take over the freed space.
		/// </summary>
		public void SetReturnsWindowVisible(bool value)
		{
			returnsWindow.Visible = value;
			OnResize();
		}

		/// <summary>
		/// Calls OnResize so the remaining panes take over the freed space.
		/// </summary>
		public void SetDrawdownsWindowVisible(bool value)
		{
			drawdownsWindow.Visible = value;
			OnResize();
		}
	}

	/// <summary>
	/// Pane type used for every window of the chart, with a 12-pixel header. NumberScaleRenderer is
	/// set by the chart's constructor.
	/// </summary>
	internal sealed class AccountPerformanceChartWindow : ChartWindow
	{
		public ChartNumberVerticalScaleRenderer NumberScaleRenderer;

		public AccountPerformanceChartWindow(ChartPriceScaleRenderer priceScaleRenderer, ChartPriceScaleRenderer leftPriceScaleRenderer)
			: base(priceScaleRenderer, leftPriceScaleRenderer)
		{
			HeaderHeight = 12;
		}

		/// <summary>
		/// Lays out the window and its left scale.
		/// </summary>
		/// <param name="info">Layout information of the price scales.</param>
		public override void OnLayout(ChartPriceScaleLayoutInfo info = null)
		{
			// Header visibility is forced back on each time the window is laid out.
			base.OnLayout(info);
			HeaderVisible = true;
			if (NumberScaleRenderer != null)
			{
				var clientRect = ClientRectangle;
				// Uses the shared width from GetChartPriceScaleLayoutInfo when it is given and 50
				// otherwise. The scale starts at x 0, reaches up into the top padding and extends
				// 2 pixels below the client area.
				var width = info != null ? info.PreferredWidthScalesLeft : 50;

				NumberScaleRenderer.Rectangle = new Rectangle(0, clientRect.Y - PaddingTop, width, clientRect.Height + 2);
			}
		}
	}

	/// <summary>
	/// Draws chart series into chart window.
	/// </summary>
	internal sealed class DrawdownRenderer : EvnorixDiagramLineRenderer
	{
		private double maximalDrawdown;
		private double averageDrawdown;

		public double MaximalDrawdown
		{
			get { return maximalDrawdown;}
			set { maximalDrawdown = value;}
		}
		public double AverageDrawdown
		{
			get { return averageDrawdown;}
			set { averageDrawdown = value;}
		}

		public DrawdownRenderer(int lineNumber) : base(lineNumber) {}

		/// <summary>
		/// Draws drawdown bars with the maximal and average drawdown levels.
		/// </summary>
		/// <param name="gr">Graphics object.</param>
		/// <param name="window">Window that contains this object.</param>
		/// <param name="windowsContainer">Contains all visible windows.</param>
		/// <param name="advParams">Additional information for drawing.</param>
		public override void Draw(Graphics gr, ChartWindow window, ChartWindowsContainerBase windowsContainer, object advParams = null)
		{
			// Returns early when there is no data or when either scale is zero.
			TradingPlatform.PresentationLayer.Renderers.Chart.IChartLegendSeries cachedSeries = LegendSeries;
			if (cachedSeries == null || cachedSeries.Count == 0 || window.XScale == 0 || window.YScale == 0)
				return;

			var clientRect = window.ClientRectangle;

			// Clips to the pane. ResetClip runs in finally, so later drawing is not clipped even
			// if painting throws.
			gr.SetClip(clientRect);

			using (var sellBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.SellColor))
			using (var averagePenDraw = TradingPlatform.PresentationLayer.Renderers.Chart.Utils.ProcessPen(new Pen(Application.Instance.Themes.SelectedTheme.AccentColor), LineStyle.Dash))
			using (var sellPenDraw = TradingPlatform.PresentationLayer.Renderers.Chart.Utils.ProcessPen(new Pen(Application.Instance.Themes.SelectedTheme.SellColor), LineStyle.Dash))
			{
				try
				{
					var points = GetPoints(window);
			
					// Screen Y of the zero value, which serves as the baseline for every bar.
					var beginScreenY = (int)Math.Round(window.PointsConverter.GetScreenY(0));
					var averageDownScreenY = (int)Math.Round(window.PointsConverter.GetScreenY(AverageDrawdown));
					gr.DrawLine(averagePenDraw, clientRect.Left, averageDownScreenY, clientRect.Right, averageDownScreenY);
					var maximalDowScreenY = (int)Math.Round(window.PointsConverter.GetScreenY(MaximalDrawdown));
					gr.DrawLine(sellPenDraw, clientRect.Left, maximalDowScreenY, clientRect.Right, maximalDowScreenY);
					// With XScale 4: colShift = 2, width = round(2.8) = 3 and halfWidth =
					// round(1.5) = 2, so a bar spans from point.X to point.X + 3. Width and half
					// width never drop below 1 pixel.
					var colShift = (int)Math.Round(window.XScale / 2);
					var width = (int)Math.Round(window.XScale * 0.7);
					var halfWidth = (int)Math.Round((double)width / 2);
					if (width < 1)
						width = 1;
					if (halfWidth < 1)
						halfWidth = 1;

					for (var i = 0; i < points.Length; i++)
					{
						var point = points[i];
						// Screen Y grows downward, so only points below the baseline produce a
						// bar. Values at or above zero draw nothing.
						if ((int)point.Y > beginScreenY)
						{
							gr.FillRectangle(sellBrush, point.X + colShift - halfWidth, beginScreenY, width, point.Y - beginScreenY);
						}
					}
				}
				finally
				{
					gr.ResetClip();
				}
			}

			// The label is drawn after the clip is reset. When advParams is not a
			// ChartRendererDrawingAdvancedParams, the label holds only the drawdown caption and no
			// hovered value.
			if (Series != null && Series.Count > 0)
			{
				var text = LocalizationKeys.KEY_CHART_LABEL_DRAWDOWN;
				var drawingAdvancedParams = advParams as TradingPlatform.PresentationLayer.Renderers.Chart.ChartRendererDrawingAdvancedParams;
				if (drawingAdvancedParams != null)
				{
					var index = (int)window.PointsConverter.GetBarIndexByScreenX(drawingAdvancedParams.CursorPosition.X);
					if (index >= 0 && index < Series.Count)
					{
						text += LocalizationKeys.TXT_COLON + cachedSeries.GetValue(index, LineNumber).ToString(LocalizationKeys.TXT_DECIMAL_FORMAT_0_0);
					}
					else
					{
						text += LocalizationKeys.TXT_NO_VALUE;
					}
				}

				AccountPerformanceChart.DrawLabel(gr, text, new Point(clientRect.Left + 5, clientRect.Top + 10));
			}
		}
	}
	/// <summary>
	/// Draws chart series into chart window.
	/// </summary>
	internal sealed class ReturnsRenderer : TradingPlatform.PresentationLayer.Renderers.Chart.EvnorixSeriesChartLineRenderer
	{
		/// <summary>
		/// Creates an instance of <see cref="ReturnsRenderer"/>.
		/// </summary>
		/// <param name="lineNumber"></param>
		public ReturnsRenderer(int lineNumber)
		{
			// The base constructor takes no line number here, so it is set directly.
			LineNumber = lineNumber;
		}

		/// <summary>
		/// Draws bar-series of [Evnorix] diagram
		/// </summary>
		/// <param name="gr">Graphics object.</param>
		/// <param name="window">Window that contains this object.</param>
		/// <param name="windowsContainer">Contains all visible windows.</param>
		/// <param name="advParams">Additional information for drawing.</param>
		public override void Draw(Graphics gr, ChartWindow window, ChartWindowsContainerBase windowsContainer, object advParams = null)
		{
			TradingPlatform.PresentationLayer.Renderers.Chart.IChartLegendSeries cachedSeries = LegendSeries;
			if (cachedSeries == null || cachedSeries.Count == 0 || window.XScale == 0 || window.YScale == 0)
				return;

			var clientRect = window.ClientRectangle;

			gr.SetClip(clientRect);

			using (var greenBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.BuyColor))
			using (var redBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.SellColor))
			{
				try
				{
					var points = GetPoints(window);
			
					var beginScreenY = (int)Math.Round(window.PointsConverter.GetScreenY(0));
					var colShift = (int)Math.Round(window.XScale / 2);
					var width = (int)Math.Round(window.XScale * 0.7);
					var halfWidth = (int)Math.Round((double)width / 2);
					if (width < 1)
						width = 1;
					if (halfWidth < 1)
						halfWidth = 1;

					for (var i = 0; i < points.Length; i++)
					{
						var point = points[i];
						// Points below the baseline get a red bar hanging down from it and points
						// above get a green bar rising to the point. A point exactly on the
						// baseline draws nothing.
						if (point.Y > beginScreenY)
						{
							gr.FillRectangle(redBrush, point.X + colShift - halfWidth, beginScreenY, width, point.Y - beginScreenY);
						}
						else if (point.Y < beginScreenY)
						{
							// The rectangle starts at point.Y so the fill height stays positive.
							gr.FillRectangle(greenBrush, point.X + colShift - halfWidth, point.Y, width, beginScreenY - point.Y);
						}
					}
				}
				finally
				{
					gr.ResetClip();
				}
			}

			if (Series != null && Series.Count > 0)
			{
				var text = LocalizationKeys.KEY_CHART_LABEL_SERIES;
				var drawingAdvancedParams = advParams as TradingPlatform.PresentationLayer.Renderers.Chart.ChartRendererDrawingAdvancedParams;
				if (drawingAdvancedParams != null)
				{
					// The hovered bar index comes from the cursor X passed in advParams. An index
					// outside the series shows the no-value text.
					var index = (int)window.PointsConverter.GetBarIndexByScreenX(drawingAdvancedParams.CursorPosition.X);
					if (index >= 0 && index < Series.Count)
					{
						text += LocalizationKeys.TXT_COLON + cachedSeries.GetValue(index, LineNumber).ToString(LocalizationKeys.TXT_DECIMAL_FORMAT_0_0);
					}
					else
					{
						text += LocalizationKeys.TXT_NO_VALUE;
					}
				}

				AccountPerformanceChart.DrawLabel(gr, text, new Point(clientRect.Left + 5, clientRect.Top + 10));
			}
		}
	}
}
