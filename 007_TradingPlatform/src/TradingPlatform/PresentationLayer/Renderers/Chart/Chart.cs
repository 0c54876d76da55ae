/*
 * Holds the state of one chart view: its renderer objects, trading and display flags, mouse and
 * keyboard tracking fields, callback slots, and the setting-key constants for mouse-wheel
 * behaviour. Most properties either read through to the MVC Model (symbol, account, time zone,
 * sessions) or forward to the trading-tools renderer. Some setters push a new value into every
 * matching renderer of the chart's windows, so those renderers must exist before the setter runs
 * for them to pick it up. The custom event accessors add and remove handlers without locks, and a
 * static constructor creates one alert-monitor observer that every chart instance shares.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Collections.Immutable;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Text;
using System.IO;
using System.Linq;
using System.Threading;
using System.Timers;
using System.Web;
using System.Xml.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Abstractions.Misc;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Mvc;
using TradingPlatform.BusinessLayer.Scripting;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Abstractions.Mvc;
using TradingPlatform.PresentationLayer.ChartLite;
using TradingPlatform.PresentationLayer.Content;
using TradingPlatform.PresentationLayer.GraphTools;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Renderers;
using TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.MVC.View;
using TradingPlatform.PresentationLayer.Properties;
using TradingPlatform.PresentationLayer.Renderers.Chart.Tools;
using TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers;
using TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.EventTrading;
using TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.PowerTrades;
using TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.Quantity;
using TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.Tape;
using TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.Therm;
using TradingPlatform.PresentationLayer.Renderers.Chart.VolumeType;
using TradingPlatform.PresentationLayer.Renderers.LadderView;
using TradingPlatform.PresentationLayer.Utils;
using Timer = System.Timers.Timer;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
	public partial class Chart : ChartBase, ICustomizable, IScrollableChart, ICrosshairable, IMvcView<ModelDataType>, IChart
	{
		private string backgroundImagePath;

		/// <summary>
		/// Rebuilt by the BackgroundImagePath setter: it becomes a new brush when the path names an
		/// existing file and becomes null when the path is empty or missing.
		/// </summary>
		internal TextureBrush imageBrush;

		protected string keyboardTradingIsActiveStr = "Keyboard Trading On";

		/// <summary>
		/// Default source tag for operations the chart sends; the SendingSource property can
		/// replace it.
		/// </summary>
		private string _sendingSource = "UserSource";

		private readonly IChartCommandProcessor _commandProcessor;

		/// <summary>
		/// Static, so every chart instance reads and writes the same clipboard content through the
		/// Clipboard property.
		/// </summary>
		private static ChartClipboardData _clipboard;

		private Action _indicatorsOverlaysChanged;

		private bool _enabledKeyBoardTrading;

		private bool _snapToCandle;

		private ChartPlateRendererAlignmentMode _plateAlignmentMode = ChartPlateRendererAlignmentMode.Right;

		private ChartMvcModel _model;

		private ChartMvcController _controller;

		private ChartZoomStickType _zoomStickType;

		public Font EvnorixChartFont;

		public ChartWindowsContainer windowsContainer;

		private bool _actionWasContinuedByPressedCTRL;

		public DataCacheToolsManagers dataCacheToolsManagers;

		private readonly AlertsToolsCache alertsToolsCache;

		private ChartToolRenderer _toolsRenderer;

		private ChartToBeginRenderer toBeginRenderer;

		private ClusterChartStateRenderer _clusterStateRenderer;

		public EvnorixChartBarSelectorRenderer barSelectorRenderer;

		public ChartMainPriceRenderer mainPriceRenderer;

		public ChartScalingByRectangleRenderer EvnorixChartScalingByRectangleRenderer;

		public ChartTradingToolsRenderer EvnorixChartTradingToolsRenderer;

		public ChartPriceLevelsRenderer PriceLevelsRenderer;

		protected ChartSpreadRenderer ChartSpreadRenderer;

		private ChartDrawingsCollection _drawings;

		public ChartOverlayStorageRenderer overlayStorageRenderer;

		public ChartVolumeBarsRenderer volumeBarsRenderer;

		public ChartCrossHairRenderer crossHairRenderer;

		public InfoWindowRenderer InfoWindowRenderer;

		public ChartQuickOERenderer QuickOERenderer;

		public ChartEndOfBarRenderer EndofBarRenderer;

		public SymbolDescriptionOnChartRenderer SymbolDescOnChartRenderer;

		public PowerTradesSettingsManager PowerTradesSettingsManager;

		public ChartPowerTradesRenderer PowerTradesRenderer;

		public ChartSelectionRenderer SelectionRenderer;

		public ChartEventTradingRenderer EventTradingRenderer;

		private ChartSessionsRenderer _sessionsRenderer;

		internal ChartDrawingSettingsToolbarRenderer _chartDrawingSettingsToolbarRenderer;

		private readonly List<ChartBaseRenderer> renderersWithDefaultSettingListFunc;

		private long _chartID;

		private int _MarginRight;

		private bool showPriceScale;

		private ChartMarginMeasurement _marginRightMeasurement;

		public ChartCashItemSeriesSettings cashItemSeriesSettings;

		public ChartPriceScaleRendererSettings priceScaleRendererSettings;

		public ChartTimeScaleRendererSettings timeScaleRendererSettings;

		private EventHandler<ChartEventArgs> _settingsChanged;

		private EventHandler<ChartEventArgs> _accountChanged;

		protected CashItem cashItem;

		public IGetOrderParameters GetOrderParametersObject;

		private readonly IFormattedValueProvider _formattedValueProvider;

		protected readonly StringFormat sf;

		protected readonly List<TradingTooltip> TradingTooltips;

		private static readonly AlertMonitorsObserver _alertMonitorsObserver;

		private Action<string> _clipboardTextReady;

		/// <summary>
		/// Key strings for the mouse-wheel settings. There is one group for each modifier state
		/// (none, Ctrl, Shift, Shift+Ctrl), and each group has keys for the action, scroll type,
		/// scroll percent, bar count and price scroll percent. Note that the key spellings are not
		/// uniform ("BarCount" and "BarsCount" both appear), so each key must be used exactly as
		/// written.
		/// </summary>
		public const string MOUSE_WHEEL_ACTION_SI = "MouseWheelAction";

		public const string MOUSE_WHEEL_ACTION_SCROLL_TYPE_SI = "ChartMouseWheelActionScrollType";

		public const string MOUSE_WHEEL_ACTION_SCROLL_PERCENT_SI = "ChartMouseWheelActionScrollPercent";

		public const string MOUSE_WHEEL_ACTION_SCROLL_BARS_COUNT_SI = "ChartMouseWheelActionScrollBarCount";

		public const string MOUSE_WHEEL_ACTION_PRICE_SCROLL_PERCENT_SI = "ChartMouseWheelActionPriceScrollPercent";

		public const string MOUSE_WHEEL_ACTION_CTRL_SI = "ChartMouseWheelActionCTRL";

		public const string MOUSE_WHEEL_ACTION_CTRL_SCROLL_TYPE_SI = "ChartMouseWheelActionCTRLScrollType";

		public const string MOUSE_WHEEL_ACTION_CTRL_SCROLL_PERCENT_SI = "ChartMouseWheelActionCTRLScrollPercent";

		public const string MOUSE_WHEEL_ACTION_CTRL_BARS_COUNT_SI = "ChartMouseWheelActionCTRLScrollBarCount";

		public const string MOUSE_WHEEL_ACTION_CTRL_PRICE_SCROLL_PERCENT_SI = "ChartMouseWheelActionCTRLPriceScrollPercent";

		public const string MOUSE_WHEEL_ACTION_SHIFT_SI = "ChartMouseWheelActionShift";

		public const string MOUSE_WHEEL_ACTION_SHIFT_SCROLL_TYPE_SI = "ChartMouseWheelActionShiftScrollType";

		public const string MOUSE_WHEEL_ACTION_SHIFT_SCROLL_PERCENT_SI = "ChartMouseWheelActionShiftScrollPercent";

		public const string MOUSE_WHEEL_ACTION_SHIFT_BARS_COUNT_SI = "ChartMouseWheelActionShiftScrollBarsCount";

		public const string MOUSE_WHEEL_ACTION_SHIFT_PRICE_SCROLL_PERCENT_SI = "ChartMouseWheelActionShiftPriceScrollPercent";

		public const string MOUSE_WHEEL_ACTION_SHIFT_CTRL_SI = "ChartMouseWheelActionShiftCtrl";

		public const string MOUSE_WHEEL_ACTION_SHIFT_CTRL_SCROLL_TYPE_SI = "ChartMouseWheelActionShiftCtrlScrollType";

		public const string MOUSE_WHEEL_ACTION_SHIFT_CTRL_SCROLL_PERCENT_SI = "ChartMouseWheelActionShiftCtrlScrollPercent";

		public const string MOUSE_WHEEL_ACTION_SHIFT_CTRL_BARS_COUNT_SI = "ChartMouseWheelActionShiftCtrlScrollBarsCount";

		public const string MOUSE_WHEEL_ACTION_SHIFT_CTRL_PRICE_SCROLL_PERCENT_SI = "ChartMouseWheelActionShiftCtrlPriceScrollPercent";

		private bool _isStopped;

		private PercentageProgress _progressValue;

		private Action<ChartCashItemSeries> _updateChanged;

		private Action<CashItem, bool> _serverUpdatedData;

		private Action _renderChartHistoryCompleted;

		private CancellationTokenSource _cancellationTokenSource = new CancellationTokenSource();

		private ChartOverlay _focusedOverlay;

		public ChartOverlay FocusedOverlay;

		public ChartMouseNativeEventArgs lastMouseMoveArgs;

		private bool _ctrlPressed;

		private bool _shiftPressed;

		private ChartMouseState _mouseState;

		private Point _lastMouseUpPoint;

		protected int lastMouseDownI1;

		private double last_mouse_down_x;

		private double last_mouse_down_y;

		private CancellationTokenSource _cts = new CancellationTokenSource();

		private Action _refreshViewThrottled;

		/// <summary>
		/// Copied from the style once, when the chart is constructed; Color is a struct, so a later
		/// change to the style does not reach this field unless it is assigned again.
		/// </summary>
		internal Color PowerTradesBackColor = Styles.BackgroundColor;

		internal Color nonChartMenu = Color.FromArgb(210, 210, 210);

		private DrawingAvailability _drawingAvailability;

		public INewToolStrategy NewToolStrategy;

		private Action _refreshEventTradingRender;

		private Action _renderChartSettingsChanged;

		private Action _renderChartControlsSettingsChanged;

		private Action _redrawGraph;

		private Action<string> _syncTime;

		private Action<string> _syncPrice;

		private Action _syncQuote;

		private Action _syncTrade;

		private Action _syncLastMouseMove;

		private Action _syncSelection;

		private Action _syncScrolling;

		private Action _syncZooming;

		private Action<bool> _showCrosshair;

		private Action<bool, bool> _invalidate;

		private Action<ShowToolBarStatusEventArgs> _showToolBarsHandler;

		private Action<ShowToolBarStatusEventArgs> _showPlateToolBarsHandler;

		private Action<ShowToolBarStatusEventArgs> _showEventTradingToolBarsHandler;

		private Action<ShowToolBarStatusEventArgs> _showSelectionToolBarsHandler;

		private Action<ShowToolBarStatusEventArgs> _showSessionToolBarsHandler;

		private Action startupTasksHandler;

		private Action unloadFromChartHandler;

		private double percentPriceLinesToRightRestore;

		private bool raization_event_handler_N_chart_Box_Settings_changed;

		private bool raization_event_handler_chart_settings_Settings_changed;

		private string _name;

		private VolumeAnalysisRenderersSet trd;

		/// <summary>
		/// Storing a path also tries to build the texture brush that paints the chart background
		/// from that image.
		/// </summary>
		internal string BackgroundImagePath
		{
			get
			{
				return backgroundImagePath;
			}
			set
			{
				backgroundImagePath = value;
				// The path is stored before the image loads, so a failed load still leaves the new
				// path in place.
				try
				{
					if (!string.IsNullOrEmpty(backgroundImagePath) && File.Exists(backgroundImagePath))
					{
						// If Image.FromFile throws, this assignment does not happen and the brush
						// from the previous path stays in use, even though the stored path has
						// changed.
						imageBrush = new TextureBrush(Image.FromFile(backgroundImagePath));
					}
					else
					{
						imageBrush = null;
					}
				}
				catch (Exception error)
				{
					// A load failure, such as a file that exists but is not a valid image, is only
					// logged and never reaches the caller.
					Core.Instance.Loggers.Log(error);
				}
			}
		}

		public Symbol Instrument
		{
			get
			{
				// Returns null when there is no model yet; IsTradingAllowed depends on this to
				// report false instead of throwing.
				return Model?.Symbol;
			}
		}

		public Account Account
		{
			get
			{
				// Unlike Instrument, this getter and the ChartHistoryType, CurrentTimeZone and
				// CurrentSessionContainer getters read Model directly, so they require Model to be
				// assigned.
				return Model.Account;
			}
		}

		public ChartHistoryType ChartHistoryType
		{
			get
			{
				return Model.ChartHistoryType;
			}
		}

		public string SendingSource
		{
			get
			{
				return _sendingSource;
			}
			set
			{
				_sendingSource = value;
			}
		}

		public TradingPlatform.BusinessLayer.TimeZone CurrentTimeZone
		{
			get
			{
				return Model.CurrentTimeZone;
			}
		}

		public ISessionsContainer CurrentSessionContainer
		{
			get
			{
				return Model.SessionsContainer;
			}
		}

		public IChartCommandProcessor CommandProcessor
		{
			get
			{
				return _commandProcessor;
			}
		}

		internal static ChartClipboardData Clipboard
		{
			get
			{
				return _clipboard;
			}
			set
			{
				_clipboard = value;
			}
		}

		/// <summary>
		/// These accessors subscribe and unsubscribe without a lock, using a compare-and-swap loop;
		/// the SettingsChanged, AccountChanged and ClipboardTextReady events below use the same
		/// pattern.
		/// </summary>
		public event Action IndicatorsOverlaysChanged
		{
			add
			{
				Action action = _indicatorsOverlaysChanged;
				Action action2;
				// Each pass builds a new combined delegate from a snapshot of the field and stores
				// it only if the field still holds that snapshot. If another thread changed the
				// field in between, CompareExchange returns the newer delegate and the loop tries
				// again with it, so no concurrent subscription is lost.
				do
				{
					action2 = action;
					Action value2 = (Action)Delegate.Combine(action2, value);
					action = Interlocked.CompareExchange(ref _indicatorsOverlaysChanged, value2, action2);
				}
				while (action != action2);
			}
			remove
			{
				Action action = _indicatorsOverlaysChanged;
				Action action2;
				do
				{
					action2 = action;
					Action value2 = (Action)Delegate.Remove(action2, value);
					action = Interlocked.CompareExchange(ref _indicatorsOverlaysChanged, value2, action2);
				}
				while (action != action2);
			}
		}

		public bool EnabledKeyBoardTrading
		{
			get
			{
				return _enabledKeyBoardTrading;
			}
			set
			{
				_enabledKeyBoardTrading = value;
			}
		}

		public bool SnapToCandle
		{
			get
			{
				return _snapToCandle;
			}
			set
			{
				// Renderers are only told when the mode actually changes; assigning the current
				// value again does nothing.
				if (_snapToCandle != value)
				{
					_snapToCandle = value;
					// Only renderers in the main window that implement ISnapToCandle get the new
					// mode; other windows are not iterated here.
					foreach (ChartBaseRenderer renderer in MainWindow.Renderers)
					{
						if (renderer is ISnapToCandle snapToCandleRenderer)
						{
							snapToCandleRenderer.ApplyNewSnapMode(_snapToCandle);
						}
					}
				}
			}
		}

		public ChartPlateRendererAlignmentMode PlatesAlignmentMode
		{
			get
			{
				return _plateAlignmentMode;
			}
			private set
			{
				_plateAlignmentMode = value;
				// Unlike SnapToCandle, this walks every window of every container and sets the
				// mode on each plate renderer, even when the value has not changed.
				IEnumerable<ChartPlateRenderer> renderers = WindowsContainers.SelectMany((ChartWindowsContainerBase container) => container.Windows).SelectMany((ChartWindow window) => window.Renderers).OfType<ChartPlateRenderer>();
				foreach (ChartPlateRenderer renderer in renderers)
				{
					renderer.AlignmentMode = value;
				}
			}
		}

		public ChartMvcModel Model
		{
			get
			{
				return _model;
			}
			private set
			{
				_model = value;
			}
		}

		public ChartMvcController Controller
		{
			get
			{
				return _controller;
			}
			private set
			{
				_controller = value;
			}
		}

		public ChartZoomStickType ZoomStickType
		{
			get
			{
				return _zoomStickType;
			}
			set
			{
				_zoomStickType = value;
			}
		}

		public bool IsOCOMode
		{
			get
			{
				// IsOCOMode, ShowingOE and ReduceOnlyMode keep no state of their own: each reads
				// and writes the trading-tools renderer, which must be assigned first.
				return EvnorixChartTradingToolsRenderer.IsOCOMode;
			}
			set
			{
				EvnorixChartTradingToolsRenderer.IsOCOMode = value;
			}
		}

		public bool ShowingOE
		{
			get
			{
				return EvnorixChartTradingToolsRenderer.ShowingOE;
			}
			set
			{
				EvnorixChartTradingToolsRenderer.ShowingOE = value;
			}
		}

		public bool ReduceOnlyMode
		{
			get
			{
				return EvnorixChartTradingToolsRenderer.ReduceOnlyMode;
			}
			set
			{
				EvnorixChartTradingToolsRenderer.ReduceOnlyMode = value;
			}
		}

		/// <summary>
		/// The checks run in order and the first one that decides wins. A missing symbol or account
		/// means false, an option calendar spread strategy means true without asking the rules
		/// manager, and any other symbol is false only when the place-order rule returns Deny for
		/// this account and symbol.
		/// </summary>
		public bool IsTradingAllowed
		{
			get
			{
				if (Instrument == null)
				{
					return false;
				}
				if (Account == null)
				{
					return false;
				}
				if (Instrument.SymbolType == SymbolType.OptionCalendarSpreadStrategy)
				{
					return true;
				}
				if (Core.Instance.RulesManager.IsAllowed(TradingRulesHelper.GetPlaceOrderRule(), Account, Instrument).Status == TradingOperationStatus.Deny)
				{
					return false;
				}
				return true;
			}
		}

		public virtual bool IsRefreshAllowed
		{
			get
			{
				return true;
			}
		}

		public ChartCashItemSeries MainCashItemSeries
		{
			get
			{
				// Null when there is no main price renderer or when its series is not a
				// ChartCashItemSeries.
				return mainPriceRenderer?.Series as ChartCashItemSeries;
			}
		}

		ChartWindowsContainerBase IScrollableChart.WindowsContainer
		{
			get
			{
				return windowsContainer;
			}
		}

		public bool ActionWasContinuedByPressedCTRL
		{
			get
			{
				return _actionWasContinuedByPressedCTRL;
			}
			set
			{
				_actionWasContinuedByPressedCTRL = value;
			}
		}

		public IChartDrawingsCollection Drawings
		{
			get
			{
				return 낒냱낝;
			}
		}

		public ChartToolRenderer ToolsRenderer
		{
			get
			{
				return _toolsRenderer;
			}
			private set
			{
				_toolsRenderer = value;
			}
		}

		public long ChartID
		{
			get
			{
				return _chartID;
			}
			private set
			{
				_chartID = value;
				// The ID is copied into every tool renderer found in every window at this moment;
				// tool renderers added afterwards are not updated by this setter.
				foreach (ChartToolRenderer toolsRenderer in WindowsContainers.SelectMany((ChartWindowsContainerBase container) => container.Windows).SelectMany((ChartWindow window) => window.Renderers)
					.OfType<ChartToolRenderer>())
				{
					toolsRenderer.chartID = _chartID;
				}
			}
		}

		private protected int MarginRight
		{
			get
			{
				return _MarginRight;
			}
			set
			{
				// Work is done only on a real change, and only once the main window and main
				// series exist.
				if (_MarginRight != value)
				{
					_MarginRight = value;
					if (MainWindow != null && MainCashItemSeries != null)
					{
						// The value passed is the index of the last bar plus the right-margin bar
						// count. For example, 500 bars and a margin of 10 bars give 499 + 10 =
						// 509.
						CheckAndSeti1(MainCashItemSeries.Count - 1 + GetMarginRightBarsCount());
					}
				}
			}
		}

		private bool ShowPriceScale
		{
			get
			{
				return showPriceScale;
			}
			set
			{
				showPriceScale = value;
				// Besides storing the flag, this sets visibility on the main window's price-scale
				// renderer and on the container's zoom renderer, skipping whichever of them is
				// null.
				MainWindow?.PriceScaleRenderer?.Visible = value;
				windowsContainer?.zoomRenderer?.Visible = value;
			}
		}

		private protected ChartMarginMeasurement MarginRightMeasurement
		{
			get
			{
				return _marginRightMeasurement;
			}
			set
			{
				_marginRightMeasurement = value;
			}
		}

		public event EventHandler<ChartEventArgs> SettingsChanged
		{
			add
			{
				EventHandler<ChartEventArgs> eventHandler = _settingsChanged;
				EventHandler<ChartEventArgs> eventHandler2;
				do
				{
					eventHandler2 = eventHandler;
					EventHandler<ChartEventArgs> value2 = (EventHandler<ChartEventArgs>)Delegate.Combine(eventHandler2, value);
					eventHandler = Interlocked.CompareExchange(ref _settingsChanged, value2, eventHandler2);
				}
				while (eventHandler != eventHandler2);
			}
			remove
			{
				EventHandler<ChartEventArgs> eventHandler = _settingsChanged;
				EventHandler<ChartEventArgs> eventHandler2;
				do
				{
					eventHandler2 = eventHandler;
					EventHandler<ChartEventArgs> value2 = (EventHandler<ChartEventArgs>)Delegate.Remove(eventHandler2, value);
					eventHandler = Interlocked.CompareExchange(ref _settingsChanged, value2, eventHandler2);
				}
				while (eventHandler != eventHandler2);
			}
		}

		public event EventHandler<ChartEventArgs> AccountChanged
		{
			add
			{
				EventHandler<ChartEventArgs> eventHandler = _accountChanged;
				EventHandler<ChartEventArgs> eventHandler2;
				do
				{
					eventHandler2 = eventHandler;
					EventHandler<ChartEventArgs> value2 = (EventHandler<ChartEventArgs>)Delegate.Combine(eventHandler2, value);
					eventHandler = Interlocked.CompareExchange(ref _accountChanged, value2, eventHandler2);
				}
				while (eventHandler != eventHandler2);
			}
			remove
			{
				EventHandler<ChartEventArgs> eventHandler = _accountChanged;
				EventHandler<ChartEventArgs> eventHandler2;
				do
				{
					eventHandler2 = eventHandler;
					EventHandler<ChartEventArgs> value2 = (EventHandler<ChartEventArgs>)Delegate.Remove(eventHandler2, value);
					eventHandler = Interlocked.CompareExchange(ref _accountChanged, value2, eventHandler2);
				}
				while (eventHandler != eventHandler2);
			}
		}

		public IFormattedValueProvider FormattedValueProvider
		{
			get
			{
				return _formattedValueProvider;
			}
		}

		public ICurrentDateTimeProvider DateTimeProvider
		{
			get
			{
				// Uses the symbol's connection as the clock, falling back to the core time
				// utilities when the model, the symbol or its connection is null.
				ICurrentDateTimeProvider currentDateTimeProvider = ((Model?.Symbol)?.Connection);
				return currentDateTimeProvider ?? Core.Instance.TimeUtils;
			}
		}

		public event Action<string> ClipboardTextReady
		{
			add
			{
				Action<string> action = _clipboardTextReady;
				Action<string> action2;
				do
				{
					action2 = action;
					Action<string> value2 = (Action<string>)Delegate.Combine(action2, value);
					action = Interlocked.CompareExchange(ref _clipboardTextReady, value2, action2);
				}
				while (action != action2);
			}
			remove
			{
				Action<string> action = _clipboardTextReady;
				Action<string> action2;
				do
				{
					action2 = action;
					Action<string> value2 = (Action<string>)Delegate.Remove(action2, value);
					action = Interlocked.CompareExchange(ref _clipboardTextReady, value2, action2);
				}
				while (action != action2);
			}
		}

		/// <summary>
		/// Runs once per process, so the single alert-monitor observer is shared by all charts.
		/// </summary>
		static Chart()
		{
			_alertMonitorsObserver = new AlertMonitorsObserver();
		}
	}
}
