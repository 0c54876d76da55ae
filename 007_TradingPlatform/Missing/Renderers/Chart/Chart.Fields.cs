// Chart centre: the chart's state that its partial files read under names no partial declares. Where the
// chart's first partial (Chart.cs) already holds the value under another name, the name here reads and writes that
// field (one value, two names); the rest are the backing fields of the chart's events and properties.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public partial class Chart
    {
        // Renderers drawn over all the chart's windows (crosshair, drawing toolbar, quick order entry, event trading,
        // end of bar, selection): drawn, asked for menus and mouse events, themed, and saved with the chart's settings.
        private List<ChartBaseRenderer> drawingRenderers;
        private List<ChartBaseRenderer> 낒냱냌 => drawingRenderers;
        private List<ChartBaseRenderer> renderersOverMainWindow => drawingRenderers;

        private BufferedGraphic performingDrawQueue => bg;

        private PercentageProgress 낒냱나 { get => _progressValue; set => _progressValue = value; }
        private Action<ChartCashItemSeries> 낒냱넍 { get => _updateChanged; set => _updateChanged = value; }
        private Action<CashItem, bool> 낒냱냅 { get => _serverUpdatedData; set => _serverUpdatedData = value; }
        private Action 낒냱낞 { get => _renderChartHistoryCompleted; set => _renderChartHistoryCompleted = value; }
        private CancellationTokenSource 낒냠냯 { get => _cancellationTokenSource; set => _cancellationTokenSource = value; }
        private CancellationTokenSource 낒냠낿 { get => _cts; set => _cts = value; }
        private ChartMouseState 낒냠냶 { get => _mouseState; set => _mouseState = value; }
        private DrawingAvailability 낒냠냂 { get => _drawingAvailability; set => _drawingAvailability = value; }
        private IChartDrawingsCollection 낒냱낝 => customToolsCache;
        private AlertsToolsCache 낒냱낹 => alertsToolsCache;
        // Reinitialized after the saved drawings are loaded: the alert lines among them are picked up again.
        private AlertsToolsCache rendererLayoutSettings => alertsToolsCache;
        private EventHandler<ChartEventArgs> 낒냱냏 => _accountChanged;
        private EventHandler<ChartEventArgs> settingsChanged => _settingsChanged;
        private Action 낒냱냫 => _indicatorsOverlaysChanged;
        private List<ChartOverlay> 낒냱낮 => _overlays;
        private Action<string> _copyToClipBoard => _clipboardTextReady;
        private ChartToBeginRenderer ToBeginRenderer { get => toBeginRenderer; set => toBeginRenderer = value; }
        private ClusterChartStateRenderer ChartStateRenderer { get => _clusterStateRenderer; set => _clusterStateRenderer = value; }
        private ChartSessionsRenderer sessionsRenderer { get => _sessionsRenderer; set => _sessionsRenderer = value; }
        internal ChartDrawingSettingsToolbarRenderer DrawingSettingsToolbarRenderer { get => _chartDrawingSettingsToolbarRenderer; set => _chartDrawingSettingsToolbarRenderer = value; }

        private readonly object 낒냱냑 = new object();
        private bool 낒냱넅;
        private ChartOverlay 낒냠낒;
        private bool 낒냠낭;
        private bool 낒냠넌;
        private Color 낒냠납;
        private Color 낒냠낷;
        private Color bottomColor => 낒냠납;
        private Color topColor => 낒냠낷;
        // Where the last mouse press was, and the main window's price range then (pans are measured from them).
        private Point 낒냠냎;
        private double 낒냠낰;
        private double 낒냠낣;
        private double _aspectRatio = double.NaN;
        private bool allowLockAspecRatio;
        private bool _lockAspectRatio;
        // The aggregation's name the chart's caption was last made for.
        private string aggregationName;

        private Action 낒냠냬;
        private Action 낒냠낤;
        private Action 낒냠냭;
        private Action 낒냠너;
        private Action 낒냠난;
        private Action<string> 낒냠냣;
        private Action<string> 낒냠넎;
        private Action 낒냠냤;
        private Action 낒냠냡;
        private Action 낒냠낙;
        private Action 낒냠낗;
        private Action 낒냠냕;
        private Action 낒냠냀;
        private Action<bool> 낒냠냞;
        private Action<bool, bool> 낒냠냼;
        private Action<ShowToolBarStatusEventArgs> 낒냠넄;
        private Action<ShowToolBarStatusEventArgs> 낒냠냮;
        private Action<ShowToolBarStatusEventArgs> 낒냠냴;
        private Action<ShowToolBarStatusEventArgs> 낒냠냖;
        private Action<ShowToolBarStatusEventArgs> 낒냠냄;
        private Action 낒냠냋;
        private Action 낒냠낟;
    }
}
