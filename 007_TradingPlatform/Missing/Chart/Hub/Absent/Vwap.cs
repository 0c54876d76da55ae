// Absent from the repository: the VWAP renderer's loader, line drawer, data extender, forward-extension drawer, its
// deviation bands and price calculator, written from ChartVwapRenderer and VwapRendererSettings. The loader is the
// repository's VwapVolumeAnalysisInstanceManager (PluginHelpers) under the renderer's names; a deviation band is the
// settings' STD band.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using PluginHelpers;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Abstractions;
using TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.VWAPRenreder;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>Loads the VWAP history and follows its new and updated items (the repository's VWAP instance manager).</summary>
    internal sealed class VwapLoader : VwapVolumeAnalysisInstanceManager
    {
        private readonly List<Action> loadedActions = new();
        private readonly List<Action<IVwapHistoryItem>> loadedItemActions = new();

        public VwapLoader() => this.Loaded += this.OnLoaded;

        private void OnLoaded()
        {
            foreach (var action in this.loadedActions.ToArray())
                action();
            foreach (var action in this.loadedItemActions.ToArray())
                action(this.LastVwapItem);
        }

        public void AddOnLoadSuccessCallback(Action callback) => this.loadedActions.Add(callback);
        public void RemoveOnLoadSuccessCallback(Action callback) => this.loadedActions.Remove(callback);
        public void AddOnLoadSuccessCallback(Action<IVwapHistoryItem> callback) => this.loadedItemActions.Add(callback);
        public void RemoveOnLoadSuccessCallback(Action<IVwapHistoryItem> callback) => this.loadedItemActions.Remove(callback);

        /// <summary>An item of the loaded VWAP changed or a new one came (the argument is the latest item).</summary>
        public void AddOnItemUpdatedCallback(Action<IVwapHistoryItem> callback)
        {
            this.VwapItemUpdated += callback;
            this.NewVwapItem += callback;
        }

        public void RemoveOnItemUpdatedCallback(Action<IVwapHistoryItem> callback)
        {
            this.VwapItemUpdated -= callback;
            this.NewVwapItem -= callback;
        }

        public void LoadData(HistoryRequestParameters parameters) => this.Load(parameters);

        public void ClearData() => this.Reset();
    }

    /// <summary>A horizontal line that carries a VWAP (or band) value to the right of its range.</summary>
    internal sealed class VwapExtensionLine
    {
        public double Price;
        public long FromTicks;
        /// <summary>long.MaxValue: to the right edge.</summary>
        public long ToTicks = long.MaxValue;
        public Pen Pen;
    }

    /// <summary>
    /// Builds the forward extensions: the last values of the latest finished VWAP ranges (and of the bands that ask
    /// for it) carried to the right, up to the first later bar whose range touches them where the settings say so.
    /// </summary>
    internal sealed class VwapForwardExtensionDrawer : IDisposable
    {
        private readonly VwapLoader loader;
        private readonly VwapRendererSettings settings;
        private volatile IReadOnlyList<VwapExtensionLine> lines = Array.Empty<VwapExtensionLine>();

        public event Action ExtendIsComplete;

        public VwapForwardExtensionDrawer(VwapLoader loader, VwapRendererSettings settings)
        {
            this.loader = loader;
            this.settings = settings;
        }

        public IReadOnlyList<VwapExtensionLine> Lines => this.lines;

        public void ExtendToForward(HistoricalData mainHistory, ISessionsContainer sessions)
        {
            var vwap = this.loader.HistoricalData;
            var result = new List<VwapExtensionLine>();
            if (this.loader.IsLoadedSuccessfully && vwap != null && vwap.Count > 0)
            {
                // The last item of every range, newest range first; the newest range is still running.
                var lastOfRange = new List<IVwapHistoryItem>();
                for (int i = vwap.Count - 1; i >= 0; i--)
                {
                    if (vwap[i, SeekOriginHistory.Begin] is IVwapHistoryItem item && (lastOfRange.Count == 0 || lastOfRange[^1].RangeIndex != item.RangeIndex))
                        lastOfRange.Add(item);
                }

                int count = Math.Max(this.settings.ShowVwapForwardExtension ? this.settings.VwapForwardExtensions : 0,
                    this.settings.ShowDeviationsForwardExtensions ? this.settings.STDForwardExtensions : 0);
                foreach (var item in lastOfRange.Skip(1).Take(Math.Max(0, count)))
                {
                    long from = item.TicksLeft;
                    if (this.settings.ShowVwapForwardExtension)
                        result.Add(this.Line(item.Value, from, this.settings.VwapForwardExtensionLinePen, mainHistory));
                    if (this.settings.ShowDeviationsForwardExtensions)
                    {
                        foreach (var deviation in this.settings.EnabledDeviations.Where(d => d.ShowForwardExtensions))
                        {
                            double offset = deviation.DeviationValueFunc(item);
                            result.Add(this.Line(VwapPriceCalculator.CalculateVwapPriceLine(item, offset), from, deviation.ForwardExtensionsPen, mainHistory));
                            result.Add(this.Line(VwapPriceCalculator.CalculateVwapPriceLine(item, -offset), from, deviation.ForwardExtensionsPen, mainHistory));
                        }
                    }
                }
            }

            this.lines = result;
            this.ExtendIsComplete?.Invoke();
        }

        private VwapExtensionLine Line(double price, long from, Pen pen, HistoricalData mainHistory)
        {
            var line = new VwapExtensionLine { Price = price, FromTicks = from, Pen = pen };
            if (this.settings.ExtendUntilIntersections && mainHistory != null)
            {
                for (int i = 0; i < mainHistory.Count; i++)
                {
                    var bar = mainHistory[i, SeekOriginHistory.Begin];
                    // A bar of the range's own time does not end its line; the next bars that reach the price do.
                    if (bar.TicksLeft <= from)
                        continue;
                    if (bar[PriceType.Low] <= price && bar[PriceType.High] >= price)
                    {
                        line.ToTicks = bar.TicksLeft;
                        break;
                    }
                }
            }
            return line;
        }

        public void Clear()
        {
            this.lines = Array.Empty<VwapExtensionLine>();
            this.ExtendIsComplete?.Invoke();
        }

        public void Dispose() => this.lines = Array.Empty<VwapExtensionLine>();
    }

    /// <summary>Carries the loaded VWAP over the chart's bars: each bar of the main history gets the VWAP value at its time, within the active sessions.</summary>
    internal sealed class VwapDataExtender
    {
        private readonly VwapLoader loader;
        private readonly VwapRendererSettings settings;
        private HistoricalData lastHistory;
        private ISessionsContainer lastSessions;

        public VwapDataExtender(VwapLoader loader, VwapRendererSettings settings)
        {
            this.loader = loader;
            this.settings = settings;
        }

        /// <summary>The VWAP value by bar time (ticks) of the main history.</summary>
        public IReadOnlyDictionary<long, double> Values { get; private set; } = new Dictionary<long, double>();

        /// <summary>Extends again over the history and sessions of the last call.</summary>
        public void Extend()
        {
            if (this.lastHistory != null)
                this.Extend(this.lastHistory, this.lastSessions);
        }

        public void Extend(HistoricalData mainHistory, ISessionsContainer sessions)
        {
            this.lastHistory = mainHistory;
            this.lastSessions = sessions;
            var vwap = this.loader.HistoricalData;
            var values = new Dictionary<long, double>();
            if (mainHistory != null && vwap != null && vwap.Count > 0)
            {
                int v = 0;
                IVwapHistoryItem current = null;
                for (int i = 0; i < mainHistory.Count; i++)
                {
                    var bar = mainHistory[i, SeekOriginHistory.Begin];
                    while (v < vwap.Count && vwap[v, SeekOriginHistory.Begin].TicksLeft <= bar.TicksLeft)
                        current = vwap[v++, SeekOriginHistory.Begin] as IVwapHistoryItem ?? current;
                    if (current != null && (sessions == null || sessions.ContainsDate(bar.TimeLeft)))
                        values[bar.TicksLeft] = current.Value;
                }
            }
            this.Values = values;
        }
    }

    /// <summary>Draws the VWAP line (coloured by its direction), its deviation bands and forward extensions over the visible time range.</summary>
    internal sealed class VwapLineDrawer : IDisposable
    {
        private readonly VwapRendererSettings settings;
        private IReadOnlyList<VwapExtensionLine> extensions = Array.Empty<VwapExtensionLine>();

        public VwapLineDrawer(VwapRendererSettings settings) => this.settings = settings;

        public double MinRendererValue { get; private set; } = double.MaxValue;
        public double MaxRendererValue { get; private set; } = double.MinValue;

        /// <summary>The index of the item that holds the time (the last one that starts at or before it; 0 before the first).</summary>
        public static int GetIndex(DateTime time, HistoricalData data, SeekOriginHistory origin)
        {
            int lo = 0, hi = data.Count - 1, found = 0;
            while (lo <= hi)
            {
                int mid = (lo + hi) / 2;
                if (data[mid, SeekOriginHistory.Begin].TimeLeft <= time)
                {
                    found = mid;
                    lo = mid + 1;
                }
                else
                    hi = mid - 1;
            }
            return origin == SeekOriginHistory.Begin ? found : data.Count - 1 - found;
        }

        public void UpdateForwardExtension(VwapForwardExtensionDrawer drawer) => this.extensions = drawer.Lines;

        public void Draw(Graphics gr, ChartWindow window, DateTime fromTime, DateTime toTime, VwapLoader loader, ChartSeriesDataConverter converter, int barsWidth, ISessionsContainer CurrentSessionContainer = null)
        {
            this.MinRendererValue = double.MaxValue;
            this.MaxRendererValue = double.MinValue;
            var data = loader?.HistoricalData;
            var points = window?.PointsConverter;
            if (data == null || data.Count == 0 || points == null)
                return;

            int first = GetIndex(fromTime, data, SeekOriginHistory.Begin);
            int last = GetIndex(toTime, data, SeekOriginHistory.Begin);
            var deviations = this.settings.ShowStandardDeviation ? this.settings.EnabledDeviations : new List<Deviation>();
            IVwapHistoryItem previous = null;
            for (int i = first; i <= last && i < data.Count; i++)
            {
                if (data[i, SeekOriginHistory.Begin] is not IVwapHistoryItem item || double.IsNaN(item.Value))
                    continue;
                if (CurrentSessionContainer != null && !CurrentSessionContainer.ContainsDate(item.TimeLeft))
                {
                    previous = null;
                    continue;
                }

                this.Track(item.Value);
                if (previous != null && previous.RangeIndex == item.RangeIndex)
                {
                    var pen = item.Direction == VwapDirection.Up ? this.settings.VwapPositiveLinePen
                        : item.Direction == VwapDirection.Down ? this.settings.VwapNegativeLinePen
                        : this.settings.VwapLinePen;
                    this.Segment(gr, points, converter, pen ?? this.settings.VwapLinePen, previous.TicksLeft, previous.Value, item.TicksLeft, item.Value);
                    foreach (var deviation in deviations)
                    {
                        double p = deviation.DeviationValueFunc(previous), c = deviation.DeviationValueFunc(item);
                        this.Segment(gr, points, converter, deviation.LinePen, previous.TicksLeft, previous.Value + p, item.TicksLeft, item.Value + c);
                        this.Segment(gr, points, converter, deviation.LinePen, previous.TicksLeft, previous.Value - p, item.TicksLeft, item.Value - c);
                        this.Track(item.Value + c);
                        this.Track(item.Value - c);
                    }
                }
                previous = item;
            }

            var rect = window.ClientRectangle;
            foreach (var line in this.extensions)
            {
                if (line.Pen == null)
                    continue;
                float y = (float)points.GetScreenY(converter?.Calculate(line.Price) ?? line.Price);
                float x1 = Math.Max(rect.Left, (float)points.GetScreenX(line.FromTicks, null));
                float x2 = line.ToTicks == long.MaxValue ? rect.Right : Math.Min(rect.Right, (float)points.GetScreenX(line.ToTicks, null));
                if (x2 > x1)
                    gr.DrawLine(line.Pen, x1, y, x2, y);
            }
        }

        private void Track(double value)
        {
            this.MinRendererValue = Math.Min(this.MinRendererValue, value);
            this.MaxRendererValue = Math.Max(this.MaxRendererValue, value);
        }

        private void Segment(Graphics gr, IPointsConverter points, ChartSeriesDataConverter converter, Pen pen, long t1, double v1, long t2, double v2)
        {
            if (pen == null)
                return;
            gr.DrawLine(pen,
                (float)points.GetScreenX(t1, null), (float)points.GetScreenY(converter?.Calculate(v1) ?? v1),
                (float)points.GetScreenX(t2, null), (float)points.GetScreenY(converter?.Calculate(v2) ?? v2));
        }

        public void Dispose() => this.extensions = Array.Empty<VwapExtensionLine>();
    }

    /// <summary>The price of a VWAP band: the VWAP value moved by the band's offset.</summary>
    internal static class VwapPriceCalculator
    {
        public static double CalculateVwapPriceLine(IVwapHistoryItem item, double deviationValue) => item.Value + deviationValue;
    }
}

namespace TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.VWAPRenreder
{
    /// <summary>A deviation band of the VWAP: the settings' STD band, with the offset it gives at an item.</summary>
    internal sealed class Deviation : STD
    {
        public Deviation(int id, double value) : base(id, value)
        {
        }

        /// <summary>The band's distance from the VWAP at the item (coefficient or percent, as set).</summary>
        public double DeviationValueFunc(IVwapHistoryItem item) => this.CalculateCurrentValue(item);

        /// <summary>Back to the band's defaults (its label kept).</summary>
        public void SetDefaultValues() => this.ResetParameters();

        /// <summary>Takes the theme's colours for its lines, area and label.</summary>
        public void SetStyles() => this.SetTheme();

        /// <summary>
        /// Takes the band's edited settings. Any change of a band makes the settings rebuild their list of enabled bands;
        /// a change of what is shown or of the values also asks for the forward extensions again. The VWAP itself
        /// (basePeriodChanged) needs no recalculation: a band is computed from each item's coefficients.
        /// </summary>
        public void Validate(IList<SettingItem> settings, ref bool forwardExtensionsChanged, ref bool basePeriodChanged, ref bool deviationsChanged, bool allowAlerts)
        {
            bool wholeHistory = false, recalculate = false, redraw = false;
            this.Update(settings, ref wholeHistory, ref recalculate, ref redraw, allowAlerts);
            forwardExtensionsChanged |= wholeHistory || recalculate;
            deviationsChanged |= wholeHistory || recalculate || redraw;
        }
    }
}
