/*
 * Builds the volume-analysis toolbar docked along the bottom of a chart and keeps its buttons in
 * step with the chart's volume-analysis renderers. The constructor creates an empty, hidden
 * toolbar, and Initialize fills it with buttons. Each button except the settings button wraps a
 * chart command whose IsActive value it mirrors. Tick is meant to be called repeatedly. It blinks
 * the dot glyph of any button whose renderer is loading, colours buttons from the current theme,
 * enables them only for a real symbol, and then refreshes their active and checked state. Clicks
 * either run a chart command or ask the application to open a "VolumeAnalysisScreen" plugin placed
 * just above the clicked button. Initialize must run before the Allow* setters, Localize or the
 * click handlers, because they use button fields that stay null until then.
 */
namespace ChartPanel
{
	using System;
	using System.Drawing;
	using System.Linq;
	using TradingPlatform.BusinessLayer;
	using TradingPlatform.PresentationLayer;
	using TradingPlatform.PresentationLayer.Plugins;
	using TradingPlatform.PresentationLayer.Renderers;
	using TradingPlatform.PresentationLayer.Renderers.Chart;
	using TradingPlatform.PresentationLayer.Renderers.Chart.Commands;
	using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Drawings;
	using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General.View;
	using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.VolumeAnalysis;
	using TradingPlatform.PresentationLayer.Renderers.Toolbar;
	using TradingPlatform.BusinessLayer.Utils;

	/// <summary>
	/// Holds no renderer state of its own. The Allow* flags are kept here and, for most features,
	/// copied into the chart's VolumeAnalysisRenderersSet.
	/// </summary>
	public class VolumeAnalisisBar
	{
		/// <summary>
		/// Used as the height of every button, and also as the width of the square settings button.
		/// </summary>
		private const int BUTTON_HEIGHT = 20;
		/// <summary>
		/// Equals BUTTON_HEIGHT plus the 5-pixel top and bottom toolbar padding set in Initialize
		/// (20 + 5 + 5). Both the Height property and OnLayoutUpdated read it.
		/// </summary>
		public const int HEIGHT = 30;
		private const int BUTTON_PADDIG = 5;
		/// <summary>
		/// Glyph shown on every VolumeAnalysisButton. Tick swaps it with null on alternate calls to
		/// make a loading button blink.
		/// </summary>
		private const string DOT_GLYPH_CODE = "\uE966";
		/// <summary>
		/// Width of every popup screen opened from this bar. Half of it (integer 105) is subtracted
		/// to centre the popup over the clicked button.
		/// </summary>
		private const int VA_SCREEN_WIDTH = 210;
		private INativeWindow Window;
		private Chart chart;
		private ToolBarRenderer ToolBarRenderer;
		private IPlugin owner;

		private ToolBarRendererButtonItem VASettingsButton;
		private ToolBarRendererButtonItem ClusterButton;
		private ToolBarRendererButtonItem StepProfileButton;
		private ToolBarRendererButtonItem LeftProfileButton;
		private ToolBarRendererButtonItem RightProfileButton;
		private ToolBarRendererButtonItem TimeStatisticsButton;
		private ToolBarRendererButtonItem TimeHistogramButton;
		private ToolBarRendererButtonItem TimeAndSalesButton;
		private ToolBarRendererButtonItem CustomProfileButton;
		private ToolBarRendererButtonItem VWAPButton;
		private ToolBarRendererButtonItem CustomVWAPButton;
		private ToolBarRendererButtonItem PowerTradesButton;
		private ToolBarRendererButtonItem VIPAnalysisButton;

		/// <summary>
		/// All features start allowed. Change them only through the properties, because a property
		/// also shows or hides the matching button and, for most features, updates the renderer
		/// set.
		/// </summary>
		private bool allowCluster = true;
		private bool allowStepProfile = true;
		private bool allowRightProfile = true;
		private bool allowTimeStatistics = true;
		private bool allowTimeHistogram = true;
		private bool allowTimeAndSales = true;
		private bool allowPowerTrades = true;
		private bool allowVWAP = true; 
		private bool allowCustomProfile = true; 

		private bool visible;
		/// <summary>
		/// Blink phase flipped on every Tick. A loading button shows its dot only on calls where
		/// this ends up false.
		/// </summary>
		private bool invertTick;

		/// <summary>
		/// The setter uses ClusterButton and chart, so it throws a NullReferenceException if it is
		/// called before Initialize.
		/// </summary>
		public bool AllowCluster
		{
			get
			{
				return this.allowCluster;
			}

			set
			{
				this.allowCluster = value;
				this.ClusterButton.Visible = value;
				this.chart.VolumeAnalysisRenderersSet.AllowCluster = value;
			}
		}

		public bool AllowStepProfile
		{
			get
			{
				return this.allowStepProfile;
			}

			set
			{
				this.allowStepProfile = value;
				this.StepProfileButton.Visible = value;
				this.chart.VolumeAnalysisRenderersSet.AllowStepProfile = value;
			}
		}

		public bool AllowRightProfile
		{
			get
			{
				return this.allowRightProfile;
			}

			set
			{
				this.allowRightProfile = value;
				this.RightProfileButton.Visible = value;
				this.chart.VolumeAnalysisRenderersSet.AllowRightProfile = value;
			}
		}

		public bool AllowTimeStatistics
		{
			get
			{
				return this.allowTimeStatistics;
			}

			set
			{
				this.allowTimeStatistics = value;
				this.TimeStatisticsButton.Visible = value;
				this.chart.VolumeAnalysisRenderersSet.AllowTimeStatistics = value;
			}
		}

		public bool AllowTimeHistogram
		{
			get
			{
				return this.allowTimeHistogram;
			}

			set
			{
				this.allowTimeHistogram = value;
				this.TimeHistogramButton.Visible = value;
				this.chart.VolumeAnalysisRenderersSet.AllowTimeHistogram = value;
			}
		}

		/// <summary>
		/// Only hides or shows the button. Unlike most Allow* setters, nothing is forwarded to the
		/// renderer set.
		/// </summary>
		public bool AllowTimeAndSales
		{
			get
			{
				return this.allowTimeAndSales;
			}

			set
			{
				this.allowTimeAndSales = value;
				this.TimeAndSalesButton.Visible = value;
			}
		}

		public bool AllowPowerTrades
		{
			get
			{
				return this.allowPowerTrades;
			}
			set
			{
				this.allowPowerTrades = value;
				this.PowerTradesButton.Visible = value;
				this.chart.VolumeAnalysisRenderersSet.AllowPowerTrades = value;
			}
		}

		/// <summary>
		/// One flag controls two buttons, so the VWAP button and the custom VWAP button are always
		/// shown or hidden together.
		/// </summary>
		public bool AllowVWAP
		{
			get
			{
				return this.allowVWAP;
			}
			set
			{
				this.allowVWAP = value;
				this.VWAPButton.Visible = value;
				this.CustomVWAPButton.Visible = value;
				this.chart.VolumeAnalysisRenderersSet.AllowVWAP = value;
			}
		}

		/// <summary>
		/// Only hides or shows the custom profile button. The renderer set is not told.
		/// </summary>
		public bool AllowCustomProfile
		{
			get
			{
				return this.allowCustomProfile;
			}
			set
			{
				this.allowCustomProfile = value;
				this.CustomProfileButton.Visible = value;
			}
		}

		public int Height => HEIGHT;

		/// <summary>
		/// The flag and the toolbar renderer's own visibility are set together, so they stay equal
		/// as long as nothing else changes the renderer.
		/// </summary>
		public bool Visible
		{
			get { return this.visible; }
			set
			{
				this.visible = value;
				this.ToolBarRenderer.Visible = value;
			}
		}

		/// <summary>
		/// Creates the toolbar without any buttons; buttons come from Initialize. Starting hidden
		/// through the Visible property hides the renderer as well as setting the flag.
		/// </summary>
		public VolumeAnalisisBar(INativeWindow window, Chart chart, IPlugin owner)
		{
			this.Window = window;
			this.chart = chart;
			this.owner = owner;

			this.ToolBarRenderer = new ToolBarRenderer(Window);
			this.ToolBarRenderer.AllowScrolling = true;
			this.Visible = false;
		}

		/// <summary>
		/// Calling this again would add a second full set of buttons and subscribe the handlers
		/// again. The button fields would then point only to the newest set.
		/// </summary>
		public void Initialize()
		{
			this.ToolBarRenderer.Padding = new NativeThickness(BUTTON_PADDIG, BUTTON_PADDIG, BUTTON_PADDIG, BUTTON_PADDIG);

			// This is a plain ToolBarRendererButtonItem, not a VolumeAnalysisButton. UpdateButtons
			// therefore skips it, and Tick never changes its glyph or enabled state.
			this.ToolBarRenderer.AddItem(this.VASettingsButton = new ToolBarRendererButtonItem
			{
				Width = BUTTON_HEIGHT,
				Height = BUTTON_HEIGHT,
				Mode = ToolBarRendererImageButtonItemMode.ImageOnly,
				Padding = BUTTON_PADDIG,
				Glyph = "\uE95C",
				Checked = false,
				HorizontalAligment = ToolBarRendererBaseItemHorizontalAligment.Center
			});
			this.VASettingsButton.OnMouseClick += this.VASettingsButton_OnMouseClick;

			// Passes allowToChangeChecking false, so Update copies the command's IsActive into
			// Active only and leaves Checked alone.
			this.ToolBarRenderer.AddItem(
				this.ClusterButton = CreateButton(
				new SetClusterVisibilityChartCommand(chart),
				this.OnClusterButtonClick, contentType: ToolBarRendererButtonItemContentType.ImageOnly));

			// A text button with allowToChangeChecking true, so its Checked state follows the
			// drawing command's IsActive on every Tick.
			this.ToolBarRenderer.AddItem(
				this.CustomProfileButton = CreateButton(
				new CreationDrawingChartCommand(chart, TradingPlatform.BusinessLayer.Chart.DrawingType.VolumeProfile),
				this.OnCustomProfielButtonClick, contentType: ToolBarRendererButtonItemContentType.TextOnly, allowToChangeChecking: true));

			// A single button stands for five step profiles, numbered 1 to 5. It counts as active
			// when any of them is. For example, if only profile 3 is visible, IsActive is true.
			var stepProfileCheckable = new MultipleCheckableWrapper(
				new SetStepProfileVisibilityChartCommand(chart, 1),
				new SetStepProfileVisibilityChartCommand(chart, 2),
				new SetStepProfileVisibilityChartCommand(chart, 3),
				new SetStepProfileVisibilityChartCommand(chart, 4),
				new SetStepProfileVisibilityChartCommand(chart, 5));
			this.ToolBarRenderer.AddItem(
				this.StepProfileButton = CreateButton(
				stepProfileCheckable,
				this.OnStepProfileButtonClick, contentType: ToolBarRendererButtonItemContentType.ImageOnly));

			this.ToolBarRenderer.AddItem(
				this.LeftProfileButton = CreateButton(
				new SetLeftProfileVisibilityChartCommand(chart),
				this.OnLeftProfileButtonClick, contentType: ToolBarRendererButtonItemContentType.ImageOnly));

			this.ToolBarRenderer.AddItem(
				this.RightProfileButton = CreateButton(
				new SetRightProfileVisibilityChartCommand(chart),
				this.OnRightProfileButtonClick, contentType: ToolBarRendererButtonItemContentType.ImageOnly));

			this.ToolBarRenderer.AddItem(
				this.TimeStatisticsButton = CreateButton(
				new SetTimeStatisticsVisibilityChartCommand(chart),
				this.OnTimeStatisticsButtonClick, contentType: ToolBarRendererButtonItemContentType.ImageOnly));

			this.ToolBarRenderer.AddItem(
				this.TimeHistogramButton = CreateButton(
				new SetTimeHistogramVisibilityChartCommand(chart),
				this.OnTimeHistogramButtonClick, contentType: ToolBarRendererButtonItemContentType.ImageOnly));

			this.ToolBarRenderer.AddItem(
				this.CustomVWAPButton = CreateButton(
				new CreationDrawingChartCommand(chart, TradingPlatform.BusinessLayer.Chart.DrawingType.VWAP),
				this.OnCustomVWAPButtonClick, contentType: ToolBarRendererButtonItemContentType.TextOnly, allowToChangeChecking: true)); 

			// Combines the five VWAP visibility commands in the same way, so the VWAP button is
			// active while any VWAP from 1 to 5 is shown.
			var vwapCheckable = new MultipleCheckableWrapper(
				new SetVwapVisibilityChartCommand(chart, 1),
				new SetVwapVisibilityChartCommand(chart, 2),
				new SetVwapVisibilityChartCommand(chart, 3),
				new SetVwapVisibilityChartCommand(chart, 4),
				new SetVwapVisibilityChartCommand(chart, 5));
			// contentType is passed here by position rather than by name. It fills the same
			// parameter, so the behaviour matches the other calls.
			this.ToolBarRenderer.AddItem(
				this.VWAPButton = CreateButton(
				vwapCheckable,
				this.OnVWAPButtonClick, ToolBarRendererButtonItemContentType.ImageOnly)); 

			this.ToolBarRenderer.AddItem(
				this.TimeAndSalesButton = CreateButton(
				new ShowTimeAndSalesChartCommand(chart),
				this.OnTimeAndSalesButtonClick, contentType: ToolBarRendererButtonItemContentType.TextOnly, allowToChangeChecking: true));

			// Created first and added on a separate line. It ends up as a VolumeAnalysisButton
			// like the others.
			PowerTradesButton = CreateButton(
				new SetPowerTradesVisibilityChartCommand(chart, TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.PowerTrades.PowerTradesType.Buy_Imbalance.GetHashCode()), // VisibilityValueType.Active in the file; the button reads only IsActive (the renderer shown), as PowerTradesSettingsManager does
				this.OnPowerTradesButtonClick,
				contentType: ToolBarRendererButtonItemContentType.ImageOnly);
			this.ToolBarRenderer.AddItem(PowerTradesButton);
		}

		/// <summary>
		/// Safe to call at any rate. Each call does one blink step, one set of enabled updates and
		/// one active/checked refresh.
		/// </summary>
		public void Tick()
		{
			try
			{
				this.invertTick = !this.invertTick;

				// False when the chart, its model or its symbol is null, or when the symbol's
				// state is Fake. Most buttons are disabled in that case.
				var symbolLoaded = this.chart != null && this.chart.Model != null && this.chart.Model.Symbol != null
					&& this.chart.Model.Symbol.State != BusinessObjectState.Fake;

				// Cluster button
				var successBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.SuccessColor);
				// New brushes are built from the currently selected theme on every call, so a
				// theme change takes effect on the next Tick.
				var warningBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.WarningColor);
				// Every loading block follows the same pattern. While loading, the glyph blinks
				// and uses the warning colour. Otherwise the dot stays shown in the success
				// colour. Enabled depends only on symbolLoaded, not on loading.
				if (this.chart.VolumeAnalysisRenderersSet.ClusterIsLoading)
				{
					// With ticks T1, T2, T3, invertTick becomes true, false, true, so the glyph
					// goes null, dot, null. The dot appears on every second call.
					this.ClusterButton.Glyph = this.invertTick ? null : DOT_GLYPH_CODE;
					this.ClusterButton.FontBrushActive = warningBrush;
				}
				else
				{
					this.ClusterButton.Glyph = DOT_GLYPH_CODE;
					this.ClusterButton.FontBrushActive = successBrush;
				}
				// A button can stay enabled while its renderer is still loading. Only a missing or
				// Fake symbol disables it.
				this.ClusterButton.Enabled = symbolLoaded;

				// Time histogram button
				if (this.chart.VolumeAnalysisRenderersSet.TimeHistogramIsLoading)
				{
					this.TimeHistogramButton.Glyph = this.invertTick ? null : DOT_GLYPH_CODE;
					this.TimeHistogramButton.FontBrushActive = warningBrush;
				}
				else
				{
					this.TimeHistogramButton.Glyph = DOT_GLYPH_CODE;
					this.TimeHistogramButton.FontBrushActive = successBrush;
				}
				this.TimeHistogramButton.Enabled = symbolLoaded;

				// Time statistics button
				if (this.chart.VolumeAnalysisRenderersSet.TimeStatisticsIsLoading)
				{
					this.TimeStatisticsButton.Glyph = this.invertTick ? null : DOT_GLYPH_CODE;
					this.TimeStatisticsButton.FontBrushActive = warningBrush;
				}
				else
				{
					this.TimeStatisticsButton.Glyph = DOT_GLYPH_CODE;
					this.TimeStatisticsButton.FontBrushActive = successBrush;
				}
				this.TimeStatisticsButton.Enabled = symbolLoaded;

				// Step Profile button
				if (this.chart.VolumeAnalysisRenderersSet.StepProfileIsLoading)
				{
					this.StepProfileButton.Glyph = this.invertTick ? null : DOT_GLYPH_CODE;
					this.StepProfileButton.FontBrushActive = warningBrush;
				}
				else
				{
					this.StepProfileButton.Glyph = DOT_GLYPH_CODE;
					this.StepProfileButton.FontBrushActive = successBrush;
				}
				this.StepProfileButton.Enabled = symbolLoaded;

				// Left Profile button
				if (this.chart.VolumeAnalysisRenderersSet.LeftProfileIsLoading)
				{
					this.LeftProfileButton.Glyph = this.invertTick ? null : DOT_GLYPH_CODE;
					this.LeftProfileButton.FontBrushActive = warningBrush;
				}
				else
				{
					this.LeftProfileButton.Glyph = DOT_GLYPH_CODE;
					this.LeftProfileButton.FontBrushActive = successBrush;
				}
				this.LeftProfileButton.Enabled = symbolLoaded;

				// Right Profile button
				if (this.chart.VolumeAnalysisRenderersSet.RightProfileIsLoading)
				{
					this.RightProfileButton.Glyph = this.invertTick ? null : DOT_GLYPH_CODE;
					this.RightProfileButton.FontBrushActive = warningBrush;
				}
				else
				{
					this.RightProfileButton.Glyph = DOT_GLYPH_CODE;
					this.RightProfileButton.FontBrushActive = successBrush;
				}
				this.RightProfileButton.Enabled = symbolLoaded;

				// Time & Sales button
				this.TimeAndSalesButton.Enabled = symbolLoaded;

				// Profile Tools Button
				this.CustomProfileButton.Enabled = symbolLoaded;

				// VWAP Tools Button
				this.CustomVWAPButton.Enabled = symbolLoaded;

				// Power Trades button

				if (this.chart.PowerTradesRenderer.IsLoading)
				{
					this.PowerTradesButton.Glyph = this.invertTick ? null : DOT_GLYPH_CODE;
					this.PowerTradesButton.FontBrushActive = warningBrush;
				}
				else
				{
					this.PowerTradesButton.Glyph = DOT_GLYPH_CODE;
					this.PowerTradesButton.FontBrushActive = successBrush;
				}
				this.PowerTradesButton.Enabled = symbolLoaded;


				// Vip Analysis button
				if (VIPAnalysisButton != null)
				{
					// Checks only the first VIPAnalysisLineToolView among the chart's tools. If
					// there is none, the button shows the steady success state.
					var vipAnalysisLine = chart.ToolsRenderer.AllTools.FirstOrDefault(t => t is VIPAnalysisLineToolView) as VIPAnalysisLineToolView;
					// Blinks only when the loading task has been initiated and is still in
					// process. The casts throw if dataCacheTool is not a POCLineDataCacheTool, and
					// the catch below then ends the tick.
					if (vipAnalysisLine != null && ((POCLineDataCacheTool)vipAnalysisLine.dataCacheTool).LoadingTaskInProcess && ((POCLineDataCacheTool)vipAnalysisLine.dataCacheTool).LoadingTaskWasInitiazed)
					{
						this.VIPAnalysisButton.Glyph = this.invertTick ? null : DOT_GLYPH_CODE;
						this.VIPAnalysisButton.FontBrushActive = warningBrush;
					}
					else
					{
						this.VIPAnalysisButton.Glyph = DOT_GLYPH_CODE;
						this.VIPAnalysisButton.FontBrushActive = successBrush;
					}

					this.VIPAnalysisButton.Enabled = symbolLoaded;
				}

				// Vwap button
				if (this.chart.VolumeAnalysisRenderersSet.VwapIsLoading)
				{
					this.VWAPButton.Glyph = this.invertTick ? null : DOT_GLYPH_CODE;
					this.VWAPButton.FontBrushActive = warningBrush;
				}
				else
				{
					this.VWAPButton.Glyph = DOT_GLYPH_CODE;
					this.VWAPButton.FontBrushActive = successBrush;
				}
				this.VWAPButton.Enabled = symbolLoaded;

				// Update checked button state
				this.UpdateButtons();

				this.ToolBarRenderer.BGisDirty();
			}
			catch
			{

			}
		}

		/// <summary>
		/// Needs Initialize first. Most labels are upper-cased after translation, but the "T&amp;S"
		/// text is not. The VWAP and VIP tooltips are upper-cased as well.
		/// </summary>
		public void Localize()
		{
			this.ClusterButton.Text = loc._("Cluster").ToUpper();
			this.StepProfileButton.Text = loc._("Step profile").ToUpper();
			this.LeftProfileButton.Text = loc._("Left profile").ToUpper();
			this.RightProfileButton.Text = loc._("Right profile").ToUpper();
			this.TimeStatisticsButton.Text = loc._("Time statistics").ToUpper();
			this.TimeHistogramButton.Text = loc._("Time histogram").ToUpper();
			this.TimeAndSalesButton.Text = loc._("T&S");
			this.CustomProfileButton.Text = loc._("Custom profile").ToUpper();
			this.CustomVWAPButton.Text = loc._("Custom VWAP").ToUpper();
			// The power-trades label and tooltip use the renderer's name constant as the
			// translation key, not a literal string.
			this.PowerTradesButton.Text = loc._(ChartPowerTradesRenderer.RENDERER_NAME).ToUpper();
			this.VWAPButton.Text = loc._("VWAP").ToUpper();
			if (VIPAnalysisButton != null)
			{
				this.VIPAnalysisButton.Text = loc._("VIP Analysis").ToUpper();
			}

			this.VASettingsButton.Tooltip = loc._("Volume Analysis Settings");
			this.ClusterButton.Tooltip = loc._("Cluster chart settings");
			this.StepProfileButton.Tooltip = loc._("Step profile");
			this.LeftProfileButton.Tooltip = loc._("Left profile");
			this.RightProfileButton.Tooltip = loc._("Right profile");
			this.TimeStatisticsButton.Tooltip = loc._("Time statistics");
			this.TimeHistogramButton.Tooltip = loc._("Time histogram");
			this.TimeAndSalesButton.Tooltip = loc._("Time and sales");
			this.CustomProfileButton.Tooltip = loc._("Custom profile tool");
			this.CustomVWAPButton.Tooltip = loc._("Custom VWAP tool");
			this.PowerTradesButton.Tooltip = loc._(ChartPowerTradesRenderer.RENDERER_NAME);
			this.VWAPButton.Tooltip = loc._("VWAP").ToUpper();
			if (VIPAnalysisButton != null)
			{
				this.VIPAnalysisButton.Tooltip = loc._("VIP Analysis").ToUpper();
			}
		}

		/// <summary>
		/// Disposes only the toolbar renderer. Event subscriptions on the buttons are not removed
		/// here.
		/// </summary>
		public void Dispose()
		{
			this.ToolBarRenderer.Dispose();
		}

		/// <summary>
		/// Pins the toolbar to the bottom of the area with the given margin, at the fixed HEIGHT.
		/// The null check lets this run before the constructor has finished assigning the renderer.
		/// </summary>
		public void OnLayoutUpdated(NativeThickness NonClientMargin, int columnSpan)
		{
			if (this.ToolBarRenderer != null)
			{
				this.ToolBarRenderer.Layout.Margin = NonClientMargin;
				this.ToolBarRenderer.Layout.ColumnSpan = columnSpan;
				this.ToolBarRenderer.Layout.Height = VolumeAnalisisBar.HEIGHT;
				this.ToolBarRenderer.Layout.VerticalAlignment = NativeVerticalAlignment.Bottom;
			}
		}

		/// <summary>
		/// Goes through the chart's command processor rather than the application, unlike the popup
		/// handlers.
		/// </summary>
		private void VASettingsButton_OnMouseClick(ToolBarRendererBaseItem obj)
		{
			this.chart.CommandProcessor.ExecuteCommand(new OpenVolumeAnalysisSettingsChartCommand(chart));
		}

		/// <summary>
		/// Each popup handler uses the same pattern: read the button bounds, choose a fixed height,
		/// and send an open-plugin command. The command carries a position, a size and a
		/// VolumeAnalysisParameters whose Parameter is the renderer or renderers to edit.
		/// </summary>
		private void OnClusterButtonClick(ToolBarRendererBaseItem sender)
		{
			var buttonBounds = this.ClusterButton.ClientRectangle;
			// Used both as the popup height and as the upward offset in GetVAScreenPosition, so
			// the popup's bottom edge lines up with the button's top edge.
			var minHeight = 320;
			Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
			{
				Name = "VolumeAnalysisScreen",
				Owner = this.owner,
				Parameters = new PluginParameters()
					.Add("POSITION", GetVAScreenPosition(buttonBounds, minHeight))
					.Add("SIZE", new System.Drawing.Size(VA_SCREEN_WIDTH, minHeight))
					.Add("PARAMETER", new VolumeAnalysisParameters
					{
						Type = VolumeAnalysisPluginType.ClusterChart,
						Parameter = chart.VolumeAnalysisRenderersSet.ClusterChartRenderer,
						Chart = chart,
						SymbolVolumeType = chart.Model.Symbol != null ? chart.Model.Symbol.VolumeType : SymbolVolumeType.Unknown,
					})
			});
		}

		/// <summary>
		/// Passes all five step-profile renderers as one array, so a single screen edits every
		/// profile that the combined button represents.
		/// </summary>
		private void OnStepProfileButtonClick(ToolBarRendererBaseItem sender)
		{
			var buttonBounds = this.StepProfileButton.ClientRectangle;
			var minHeight = 470;
			Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
			{
				Name = "VolumeAnalysisScreen",
				Owner = this.owner,
				Parameters = new PluginParameters()
					.Add("POSITION", GetVAScreenPosition(buttonBounds, minHeight))
					.Add("SIZE", new System.Drawing.Size(VA_SCREEN_WIDTH, minHeight))
					.Add("PARAMETER", new VolumeAnalysisParameters
					{
						Type = VolumeAnalysisPluginType.StepProfile,
						Parameter = new ChartStepProfileRenderer[] {
							this.chart.VolumeAnalysisRenderersSet.StepProfileRenderer1,
							this.chart.VolumeAnalysisRenderersSet.StepProfileRenderer2,
							this.chart.VolumeAnalysisRenderersSet.StepProfileRenderer3,
							this.chart.VolumeAnalysisRenderersSet.StepProfileRenderer4,
							this.chart.VolumeAnalysisRenderersSet.StepProfileRenderer5 },
						Chart = chart,
						SymbolVolumeType = chart.Model.Symbol != null ? chart.Model.Symbol.VolumeType : SymbolVolumeType.Unknown,
					})
			});
		}

		private void OnLeftProfileButtonClick(ToolBarRendererBaseItem sender)
		{
			var buttonBounds = this.LeftProfileButton.ClientRectangle;
			var minHeight = 515;
			Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
			{
				Name = "VolumeAnalysisScreen",
				Owner = this.owner,
				Parameters = new PluginParameters()
					.Add("POSITION", GetVAScreenPosition(buttonBounds, minHeight))
					.Add("SIZE", new System.Drawing.Size(VA_SCREEN_WIDTH, minHeight))
					.Add("PARAMETER", new VolumeAnalysisParameters
					{
						Type = VolumeAnalysisPluginType.LeftProfile,
						Parameter = chart.VolumeAnalysisRenderersSet.LeftProfileRenderer,
						Chart = chart,
						SymbolVolumeType = chart.Model.Symbol != null ? chart.Model.Symbol.VolumeType : SymbolVolumeType.Unknown,
					})
			});
		}

		private void OnRightProfileButtonClick(ToolBarRendererBaseItem sender)
		{
			var buttonBounds = this.RightProfileButton.ClientRectangle;
			var minHeight = 515;
			Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
			{
				Name = "VolumeAnalysisScreen",
				Owner = this.owner,
				Parameters = new PluginParameters()
					.Add("POSITION", GetVAScreenPosition(buttonBounds, minHeight))
					.Add("SIZE", new System.Drawing.Size(VA_SCREEN_WIDTH, minHeight))
					.Add("PARAMETER", new VolumeAnalysisParameters
					{
						Type = VolumeAnalysisPluginType.RightProfile,
						Parameter = chart.VolumeAnalysisRenderersSet.RightProfileRenderer,
						Chart = chart,
						SymbolVolumeType = chart.Model.Symbol != null ? chart.Model.Symbol.VolumeType : SymbolVolumeType.Unknown,
					})
			});
		}

		private void OnTimeStatisticsButtonClick(ToolBarRendererBaseItem sender)
		{
			var buttonBounds = this.TimeStatisticsButton.ClientRectangle;
			var minHeight = 520;
			Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
			{
				Name = "VolumeAnalysisScreen",
				Owner = this.owner,
				Parameters = new PluginParameters()
					.Add("POSITION", GetVAScreenPosition(buttonBounds, minHeight))
					.Add("SIZE", new System.Drawing.Size(VA_SCREEN_WIDTH, minHeight))
					.Add("PARAMETER", new VolumeAnalysisParameters
					{
						Type = VolumeAnalysisPluginType.TimeStatistic,
						Parameter = chart.VolumeAnalysisRenderersSet.TimeStatisticRenderer,
						Chart = chart,
						SymbolVolumeType = chart.Model.Symbol != null ? chart.Model.Symbol.VolumeType : SymbolVolumeType.Unknown,
					}),
			});
		}

		/// <summary>
		/// Works out the position inline with the same formula as GetVAScreenPosition. With a
		/// height of 120, the popup ends at the button's top edge.
		/// </summary>
		private void OnTimeHistogramButtonClick(ToolBarRendererBaseItem sender)
		{
			var buttonBounds = this.TimeHistogramButton.ClientRectangle;
			var minHeight = 120;
			Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
			{
				Name = "VolumeAnalysisScreen",
				Owner = this.owner,
				Parameters = new PluginParameters()
					.Add("POSITION", this.ToolBarRenderer.PointToScreen(buttonBounds.X + buttonBounds.Width / 2 - VolumeAnalisisBar.VA_SCREEN_WIDTH / 2, buttonBounds.Y - minHeight))
					.Add("SIZE", new System.Drawing.Size(VA_SCREEN_WIDTH, minHeight))
					.Add("PARAMETER", new VolumeAnalysisParameters
					{
						Type = VolumeAnalysisPluginType.TimeHistogram,
						Parameter = chart.VolumeAnalysisRenderersSet.TimeHistogramRenderer,
						Chart = chart,
						SymbolVolumeType = chart.Model.Symbol != null ? chart.Model.Symbol.VolumeType : SymbolVolumeType.Unknown,
					}),
			});
		}

		/// <summary>
		/// Runs the show command directly instead of opening a popup. The same command type also
		/// gives this button its active and checked state.
		/// </summary>
		private void OnTimeAndSalesButtonClick(ToolBarRendererBaseItem sender)
		{
			this.chart.CommandProcessor.ExecuteCommand(new ShowTimeAndSalesChartCommand(this.chart));
		}

		private void OnCustomProfielButtonClick(ToolBarRendererBaseItem sender)
		{
			this.chart.CommandProcessor.ExecuteCommand(new CreationDrawingChartCommand(chart, TradingPlatform.BusinessLayer.Chart.DrawingType.VolumeProfile));
		}

		private void OnCustomVWAPButtonClick(ToolBarRendererBaseItem sender)
		{
			this.chart.CommandProcessor.ExecuteCommand(new CreationDrawingChartCommand(chart, TradingPlatform.BusinessLayer.Chart.DrawingType.VWAP)); 
		}

		/// <summary>
		/// Passes the chart's power-trades settings manager as Parameter rather than a renderer.
		/// </summary>
		private void OnPowerTradesButtonClick(ToolBarRendererBaseItem obj)
		{
			var buttonBounds = this.PowerTradesButton.ClientRectangle;
			var minHeight = 400;
			Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
			{
				Name = "VolumeAnalysisScreen",
				Owner = this.owner,
				Parameters = new PluginParameters()
					.Add("POSITION", GetVAScreenPosition(buttonBounds, minHeight))
					.Add("SIZE", new System.Drawing.Size(VA_SCREEN_WIDTH, minHeight))
					.Add("PARAMETER", new VolumeAnalysisParameters
					{
						Type = VolumeAnalysisPluginType.PowerTrades,
						Parameter = chart.PowerTradesSettingsManager,
						Chart = chart,
						SymbolVolumeType = chart.Model.Symbol != null ? chart.Model.Symbol.VolumeType : SymbolVolumeType.Unknown,
					})
			});
		}

		/// <summary>
		/// Like the step-profile handler, sends all five VWAP renderers in one array.
		/// </summary>
		private void OnVWAPButtonClick(ToolBarRendererBaseItem obj)
		{
			var buttonBounds = this.VWAPButton.ClientRectangle;
			var minHeight = 350;
			Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
			{
				Name = "VolumeAnalysisScreen",
				Owner = this.owner,
				Parameters = new PluginParameters()
					.Add("POSITION", GetVAScreenPosition(buttonBounds, minHeight))
					.Add("SIZE", new System.Drawing.Size(VA_SCREEN_WIDTH, minHeight))
					.Add("PARAMETER", new VolumeAnalysisParameters
					{
						Type = VolumeAnalysisPluginType.Vwap, 
						Parameter = new ChartVwapRenderer[] {
							this.chart.VolumeAnalysisRenderersSet.VwapRenderer1,
							this.chart.VolumeAnalysisRenderersSet.VwapRenderer2,
							this.chart.VolumeAnalysisRenderersSet.VwapRenderer3,
							this.chart.VolumeAnalysisRenderersSet.VwapRenderer4,
							this.chart.VolumeAnalysisRenderersSet.VwapRenderer5 },
						Chart = chart,
						SymbolVolumeType = chart.Model.Symbol != null ? chart.Model.Symbol.VolumeType : SymbolVolumeType.Unknown,
					})
			});
		}

		/// <summary>
		/// Builds every command-bound button. Returning a VolumeAnalysisButton is what lets
		/// UpdateButtons find these buttons later by type. allowToChangeChecking decides whether
		/// Checked follows the command or is left as it is.
		/// </summary>
		private ToolBarRendererButtonItem CreateButton(
			ICheckable checkable,
			Action<ToolBarRendererBaseItem> onClickHandler,
			ToolBarRendererButtonItemContentType contentType = ToolBarRendererButtonItemContentType.ImageOnly,
			bool allowToChangeChecking = false)
		{
			// Image-only buttons have their text shifted 3 pixels left. Text-only buttons get no
			// horizontal shift. Every button gets the same 2-pixel upward shift.
			var textCorrectionX = contentType == ToolBarRendererButtonItemContentType.ImageOnly ? -3 : 0;
			var button = new VolumeAnalysisButton(
				checkable,
				allowToChangeChecking)
			{
				Glyph = DOT_GLYPH_CODE,
				Mode = ToolBarRendererImageButtonItemMode.ImageOnly,
				ColorStyle = ToolBarRendererButtonItemColorStyle.FontColor,
				ContentType = contentType,
				Height = BUTTON_HEIGHT,
				Padding = BUTTON_PADDIG,
				TextCorrectionY = -2,
				TextCorrectionX = textCorrectionX,
				Font = Resources.Fonts.UbuntuBold10
			};
			button.OnMouseClick += onClickHandler;
			return button;
		}

		/// <summary>
		/// Refreshes only VolumeAnalysisButton items. The settings button and any other item type
		/// are left unchanged.
		/// </summary>
		private void UpdateButtons()
		{
			foreach (var b in this.ToolBarRenderer.Items.OfType<VolumeAnalysisButton>())
			{
				b.Update();
			}
		}

		/// <summary>
		/// Links a toolbar button to an ICheckable so the button's state can be pulled from the
		/// command on each Tick instead of being pushed by events.
		/// </summary>
		private class VolumeAnalysisButton : ToolBarRendererButtonItem
		{
			private readonly ICheckable checkable;

			private readonly bool allowToChangeChecking;

			public VolumeAnalysisButton(
				ICheckable checkable,
				bool allowToChangeChecking)
			{
				this.allowToChangeChecking = allowToChangeChecking;
				this.checkable = checkable;
			}

			/// <summary>
			/// Active always copies IsActive. Checked is written only when allowToChangeChecking is
			/// true; otherwise it keeps whatever value the toolbar or a click last gave it.
			/// </summary>
			public void Update()
			{
				this.Active = this.checkable.IsActive;
				if (this.allowToChangeChecking)
				{
					this.Checked = this.checkable.IsActive;
				}
			}
		}

		/// <summary>
		/// Presents several commands as one ICheckable. With an empty array, Any returns false, so
		/// the wrapper is never active.
		/// </summary>
		private class MultipleCheckableWrapper : ICheckable
		{
			private readonly ICheckable[] checkables;

			public bool IsActive => this.checkables.Any(i => i.IsActive);

			public MultipleCheckableWrapper(params ICheckable[] checkables)
			{
				this.checkables = checkables;
			}
		}

		/// <summary>
		/// Centres a VA_SCREEN_WIDTH-wide popup over the button and places it minHeight pixels
		/// above the button's top, in toolbar coordinates, then converts that point to screen
		/// coordinates. For example, with X=100, Width=40 and minHeight=320, x is 100 + 20 - 105 =
		/// 15 and y is Y - 320. Both halvings use integer division.
		/// </summary>
		private Point GetVAScreenPosition(System.Drawing.Rectangle buttonBounds, int minHeight)
		{
			return this.ToolBarRenderer.PointToScreen(buttonBounds.X + buttonBounds.Width / 2 - VolumeAnalisisBar.VA_SCREEN_WIDTH / 2, buttonBounds.Y - minHeight);
		}
	}
}
