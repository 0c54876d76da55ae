// Chart centre: the chart's members its partial files call and no partial holds, written from the callers
// (or joined to the member that does the work under another name).
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Licence;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public partial class Chart
    {
        private ChartPriceScaleRenderer MainWindowPriceScaleRenderer => MainWindow?.PriceScaleRenderer;

        // The chart's background picture (BackgroundImagePath) is its background brush; without one the gradient is drawn.
        private Brush backgroundBrush => imageBrush;

        // The right margin in bars: the empty slots kept right of the last bar.
        private int barsSpacingIncrement => MarginRightAsBarsNumber;

        private int GetMarginRightBarsCount() => MarginRightAsBarsNumber;

        private void AllLicenceRule_Updated(LicencesManager licences) => OnLicenceRulesUpdate();

        private void onIndicatorUpdated(ScriptInfo script, ScriptInfoEventArgs e)
        {
            CheckIndicatorsAvailability();
            RedrawBuffer();
        }

        // What the licence allows has changed: the chart is drawn again with its indicators' new availability.
        private void CallVisibility_Changed() => RedrawBuffer();

        // The price range changed by a wheel zoom: the grid and scales are drawn for it.
        private void UpdateGridPanel() => RedrawBuffer();

        // The chart's status labels over the main window: keyboard trading when on, and the trading hints.
        private void DrawStatuses(Graphics gr)
        {
            if (EnabledKeyBoardTrading)
                DrawKeyBoardTradingStatus(gr);
            DrawTradingTooltips(gr);
        }

        // A history (re)load has finished: the cluster chart rebuilds its data sources on its next draw.
        private void CallOnHistoryLoaded(bool forceReload) => VolumeAnalysisRenderersSet?.ClusterChartRenderer?.OnHistoryLoaded();

        // The indicators a settings list holds, each with its renderer's parameters.
        private IEnumerable<IndicatorRestoreItem> 냶(SettingsHolder settings) =>
            RestoreIndicatorsSettings(settings).Select(x => new IndicatorRestoreItem { Indicator = x.Item1, IndicatorRendererParameters = x.Item2 });
    }
}
