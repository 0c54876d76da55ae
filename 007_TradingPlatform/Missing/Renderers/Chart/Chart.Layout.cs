// Chart centre: the chart's layout pieces its settings getter/setter call and no file holds, written from
// their callers: the overlays (compare symbols) and the hidden indicators saved with the chart, the separate price
// scale's settings, the disconnection mark, the info window kinds that keep no hovered-bar option.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.LadderView;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public partial class Chart
    {
        private const string HiddenIndicatorsSettingName = "HiddenIndicators";
        private const string SavedCompareSymbolsSettingName = "SavedCompareSymbols";
        private const string OverlaySymbolsSettingName = "OverlaySymbols";

        /// <summary>The separate price scale's own settings (shown while the model's separate-scale mode is on).</summary>
        private readonly SeparatePriceScaleSettings separatePriceScaleSettings = new SeparatePriceScaleSettings();

        /// <summary>Marks the bar where the chart's connection was lost.</summary>
        public DisconnectionIndicatorRenderer DisconnectionIndicatorRenderer { get; private set; }

        /// <summary>The positions (in the indicators' order) of the indicators the user hid.</summary>
        private SettingItem CreateHiddenIndicatorsSetting()
        {
            var hidden = this.IndicatorRenderers.Select((r, i) => (r, i)).Where(x => !x.r.Visible).Select(x => x.i.ToString());
            return new SettingItemString(HiddenIndicatorsSettingName, string.Join(";", hidden)) { VisibilityMode = VisibilityMode.Hidden };
        }

        /// <summary>Each overlay (compare symbol) with its full settings.</summary>
        private SettingItem CreateSavedCompareSymbolsSetting()
        {
            var items = this.Overlays.Select((o, i) => (SettingItem)new SettingItemGroup(SavedCompareSymbolsSettingName + i, o.Settings, i)).ToList();
            return new SettingItemGroup(SavedCompareSymbolsSettingName, items) { VisibilityMode = VisibilityMode.Hidden };
        }

        /// <summary>The overlays' symbol ids (what an older layout holds without the overlays' settings).</summary>
        private SettingItem CreateOverlaySymbolsSetting()
            => new SettingItemString(OverlaySymbolsSettingName, string.Join(";", this.Overlays.Select(o => o.Symbol?.Id).Where(id => id != null)))
            { VisibilityMode = VisibilityMode.Hidden };

        private IEnumerable<ChartOverlay> LoadAndParseSavedCompareSymbols(SettingsHolder settings)
        {
            if (!settings.TryGetValue(SavedCompareSymbolsSettingName, out var item) || item.Value is not IList<SettingItem> groups)
                yield break;

            foreach (var group in groups.OfType<SettingItemGroup>())
            {
                if (group.Value is not IList<SettingItem> overlaySettings)
                    continue;
                var overlay = new ChartOverlay(this, this.ChartHistoryType);
                overlay.Settings = overlaySettings;
                if (overlay.Symbol != null)
                    yield return overlay;
                else
                    overlay.Dispose();
            }
        }

        /// <summary>Adds an overlay for each saved symbol id no overlay shows yet.</summary>
        private void LoadAndParseOverlaySymbols(SettingsHolder settings)
        {
            if (!settings.TryGetValue(OverlaySymbolsSettingName, out var item) || item.Value is not string ids || ids.Length == 0)
                return;

            foreach (var id in ids.Split(';', StringSplitOptions.RemoveEmptyEntries))
            {
                if (this.Overlays.Any(o => o.Symbol?.Id == id))
                    continue;
                var symbol = Core.Instance.Symbols.FirstOrDefault(s => s.Id == id);
                if (symbol == null)
                    continue;
                var overlay = new ChartOverlay(this, this.ChartHistoryType) { Symbol = symbol };
                this.AddOverlaySymbol(overlay, true, true);
            }
        }

        private void LoadHiddenIndicators(SettingsHolder settings)
        {
            if (!settings.TryGetValue(HiddenIndicatorsSettingName, out var item) || item.Value is not string positions || positions.Length == 0)
                return;

            var renderers = this.IndicatorRenderers;
            foreach (var position in positions.Split(';', StringSplitOptions.RemoveEmptyEntries))
            {
                if (int.TryParse(position, out int i) && i >= 0 && i < renderers.Count)
                    renderers[i].Visible = false;
            }
        }

        /// <summary>After a history load: marks the last bar while the symbol's connection is down, clears the mark otherwise.</summary>
        private void CheckAndSetDisconnectionIndex()
        {
            if (this.DisconnectionIndicatorRenderer == null)
                return;

            var history = this.MainCashItemSeries?.CashItem?.historicalData;
            bool disconnected = this.Instrument?.Connection is { Connected: false };
            this.DisconnectionIndicatorRenderer.DisconnectionTime = disconnected && history != null && history.Count > 0
                ? history[0, SeekOriginHistory.End].TimeLeft
                : null;
        }
    }

    /// <summary>The separate price scale's settings: a price scale settings set of its own, shown under a relation.</summary>
    internal sealed class SeparatePriceScaleSettings
    {
        private readonly ChartPriceScaleRendererSettings settings = new ChartPriceScaleRendererSettings();

        public IList<SettingItem> GetSettings(SettingItemRelation relation, int sortIndex)
        {
            var items = this.settings.Settings;
            foreach (var item in items)
            {
                item.Relation = relation;
                item.SortIndex = sortIndex;
            }
            return items;
        }

        public void SetSettings(IList<SettingItem> items) => this.settings.Settings = items;
    }

    /// <summary>Renderers that draw another chart inside a chart's window; they take the chart's settings as they are
    /// loaded (none is made in this repository).</summary>
    public abstract class SubChartRenderer : ChartBaseRenderer
    {
    }

    /// <summary>Draws a dashed mark at the bar where the connection was lost.</summary>
    public class DisconnectionIndicatorRenderer : ChartBaseRenderer
    {
        private readonly IGetOrderParameters orderParameters;

        public DisconnectionIndicatorRenderer(IGetOrderParameters orderParameters)
        {
            this.orderParameters = orderParameters;
        }

        /// <summary>The time of the bar the mark stands on; null draws nothing.</summary>
        public DateTime? DisconnectionTime { get; set; }

        public override void Draw(Graphics gr, ChartWindow window, ChartWindowsContainerBase windowsContainer, object advParams = null)
        {
            if (this.DisconnectionTime is not DateTime time || window?.PointsConverter == null)
                return;

            float x = (float)window.PointsConverter.GetScreenX(time.Ticks);
            var rect = window.ClientRectangle;
            if (x < rect.Left || x > rect.Right)
                return;

            using var pen = new Pen(Application.Instance.Themes.SelectedTheme.DangerColor) { DashStyle = DashStyle.Dash };
            gr.DrawLine(pen, x, rect.Top, x, rect.Bottom);
        }
    }

    /// <summary>The info window of the day's changes (a summary, not a hovered bar's values).</summary>
    public class ChangesDaySummaryRenderer : InfoWindowRenderer
    {
        public ChangesDaySummaryRenderer(Chart chart, ChartWindow window) : base(chart, window) { }
    }

    /// <summary>The info window of symbols with no trades (no hovered bar's trade values to follow).</summary>
    public class InfoWindowNoTradesRenderer : InfoWindowRenderer
    {
        public InfoWindowNoTradesRenderer(Chart chart, ChartWindow window) : base(chart, window) { }
    }

    /// <summary>The chart's colours not in the theme: the background the power trades are painted over.</summary>
    internal static class Styles
    {
        public static Color BackgroundColor => Application.Instance.Themes.SelectedTheme.PrimaryBackColor;
    }
}
