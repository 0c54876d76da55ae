/*
 * Draws a forward-curve chart of up to ten price curves. Each curve has a fair-price line, three
 * marked historical lines and a plate that carries its caption. The constructor builds a fixed
 * pool of ten renderer slots. UpdateSeries fills slot i from the i-th input series, empties and
 * hides the unused slots, and sets the x range and the y scaler. OnThemeChanged gives slot i the
 * i-th theme colour on every line and on its plate. Plate and price-line events are re-raised
 * through this class's own events, and a hover box listing the values under the mouse is painted
 * after the base bitmap.
 */
namespace TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.ForwardCurve
{
    using Resources = TradingPlatform.PresentationLayer.Plugins.Resources;
    using System;
    using System.Collections.Generic;
    using System.Drawing;
    using System.Threading;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Chart;
    using TradingPlatform.BusinessLayer.Native;
    using TradingPlatform.BusinessLayer.Utils;
    using TradingPlatform.PresentationLayer.Renderers.Chart;

    /// <summary>
    /// Slot i is index i in priceRenderers, fairPriceRenderers, historicalRenderers and
    /// platesRenderer.Items, so all four collections must keep the same order and the same count of
    /// ten.
    /// </summary>
    public class ForwardCurveChart : XYAxlesChart {
        /// <summary>
        /// Set by UpdateSeries to true only when priceSeries is non-null and has at least one
        /// series; DrawHoverInfo draws nothing while it is false.
        /// </summary>
        private bool hasCorrectData;
        private const int MaxSeriesCount = 10;
        /// <summary>
        /// Backing delegate for OnContextMenuRequested; OnRendererContextMenuRequested invokes it
        /// when a price line asks for a menu.
        /// </summary>
        private Func<ForwardCurveEvnorixChartXYSeries, EvnorixXYSeriesModifyableData, NativeContextMenu> contextMenuRequested;
        private bool readOnly;
        /// <summary>
        /// Holds one plate per slot; its remove and settings clicks are mapped back to a slot with
        /// Items.IndexOf.
        /// </summary>
        private ForwardCurvePlatesRenderer platesRenderer;
        /// <summary>
        /// Only these renderers are subscribed to point-edit and context-menu events, and only they
        /// receive the ReadOnly flag.
        /// </summary>
        private List<ForwardCurveEvnorixStyledLineRenderer> priceRenderers = new List<ForwardCurveEvnorixStyledLineRenderer>();
        private List<ForwardCurveEvnorixStyledLineRenderer> fairPriceRenderers = new List<ForwardCurveEvnorixStyledLineRenderer>();
        private List<List<ForwardCurveEvnorixStyledLineRenderer>> historicalRenderers = new List<List<ForwardCurveEvnorixStyledLineRenderer>>();
        /// <summary>
        /// Both delegates receive the Tag of the price series whose plate was clicked, not the
        /// plate itself.
        /// </summary>
        private Action<object> removeRoot;
        private Action<object> settingsRoot;
        /// <summary>
        /// Captions placed before the historical values in the hover text; the initial values come
        /// from g.qf calls and can be replaced through the properties below.
        /// </summary>
        private string history1Label = g.qf.낚냮();
        private string history2Label = g.qf.낚냴();
        private string history3Label = g.qf.낚냖();

        /// <summary>
        /// The cast holds because ChartWindowFactory always creates an EvnorixChartDiagramWindow as
        /// the main window.
        /// </summary>
        public EvnorixChartDiagramWindow DiagramWindow => (EvnorixChartDiagramWindow)MainWindow;

        public event Func<ForwardCurveEvnorixChartXYSeries, EvnorixXYSeriesModifyableData, NativeContextMenu> OnContextMenuRequested {
            add {
                Func<ForwardCurveEvnorixChartXYSeries, EvnorixXYSeriesModifyableData, NativeContextMenu> comparand;
                Func<ForwardCurveEvnorixChartXYSeries, EvnorixXYSeriesModifyableData, NativeContextMenu> func3 = this.contextMenuRequested;
                // Lock-free subscribe: combine with the current delegate, then publish only if the
                // field still holds the value read; if another thread changed it meanwhile, retry
                // with the new value. The other events here use the same loop.
                do {
                    comparand = func3;
                    Func<ForwardCurveEvnorixChartXYSeries, EvnorixXYSeriesModifyableData, NativeContextMenu> func4 = (Func<ForwardCurveEvnorixChartXYSeries, EvnorixXYSeriesModifyableData, NativeContextMenu>)Delegate.Combine(comparand, value);
                    func3 = Interlocked.CompareExchange<Func<ForwardCurveEvnorixChartXYSeries, EvnorixXYSeriesModifyableData, NativeContextMenu>>(ref this.contextMenuRequested, func4, comparand);
                }
                while (func3 != comparand);
            }
            remove {
                Func<ForwardCurveEvnorixChartXYSeries, EvnorixXYSeriesModifyableData, NativeContextMenu> comparand;
                Func<ForwardCurveEvnorixChartXYSeries, EvnorixXYSeriesModifyableData, NativeContextMenu> func3 = this.contextMenuRequested;
                do {
                    comparand = func3;
                    // Delegate.Remove leaves the list unchanged when value was never added, so an
                    // unmatched unsubscribe is harmless.
                    Func<ForwardCurveEvnorixChartXYSeries, EvnorixXYSeriesModifyableData, NativeContextMenu> func4 = (Func<ForwardCurveEvnorixChartXYSeries, EvnorixXYSeriesModifyableData, NativeContextMenu>)Delegate.Remove(comparand, value);
                    func3 = Interlocked.CompareExchange<Func<ForwardCurveEvnorixChartXYSeries, EvnorixXYSeriesModifyableData, NativeContextMenu>>(ref this.contextMenuRequested, func4, comparand);
                }
                while (func3 != comparand);
            }
        }

        /// <summary>
        /// The flag is set on the renderer objects, which stay in place across UpdateSeries, so it
        /// survives series replacement; fair-price and historical lines never receive it.
        /// </summary>
        public bool ReadOnly {
            get => this.readOnly;
            set {
                this.readOnly = value;
                foreach (ForwardCurveEvnorixStyledLineRenderer renderer in this.priceRenderers) {
                    renderer.ReadOnly = this.readOnly;
                }
            }
        }

        public event Action<object> OnRemoveRoot {
            add {
                Action<object> comparand;
                Action<object> action3 = this.removeRoot;
                do {
                    comparand = action3;
                    Action<object> action4 = (Action<object>)Delegate.Combine(comparand, value);
                    action3 = Interlocked.CompareExchange<Action<object>>(ref this.removeRoot, action4, comparand);
                }
                while (action3 != comparand);
            }
            remove {
                Action<object> comparand;
                Action<object> action3 = this.removeRoot;
                do {
                    comparand = action3;
                    Action<object> action4 = (Action<object>)Delegate.Remove(comparand, value);
                    action3 = Interlocked.CompareExchange<Action<object>>(ref this.removeRoot, action4, comparand);
                }
                while (action3 != comparand);
            }
        }

        public event Action<object> OnSettingsRoot {
            add {
                Action<object> comparand;
                Action<object> action3 = this.settingsRoot;
                do {
                    comparand = action3;
                    Action<object> action4 = (Action<object>)Delegate.Combine(comparand, value);
                    action3 = Interlocked.CompareExchange<Action<object>>(ref this.settingsRoot, action4, comparand);
                }
                while (action3 != comparand);
            }
            remove {
                Action<object> comparand;
                Action<object> action3 = this.settingsRoot;
                do {
                    comparand = action3;
                    Action<object> action4 = (Action<object>)Delegate.Remove(comparand, value);
                    action3 = Interlocked.CompareExchange<Action<object>>(ref this.settingsRoot, action4, comparand);
                }
                while (action3 != comparand);
            }
        }

        /// <summary>
        /// Write-only; the format is dropped when scaleSettings is null at the time of the call.
        /// </summary>
        public string YCustomFormat {
            set {
                if (this.scaleSettings != null) {
                    this.scaleSettings.StringFormatY = value;
                }
            }
        }

        public string History1Label {
            get => this.history1Label;
            set => this.history1Label = value;
        }

        public string History2Label {
            get => this.history2Label;
            set => this.history2Label = value;
        }

        public string History3Label {
            get => this.history3Label;
            set => this.history3Label = value;
        }

        /// <summary>
        /// The series passed here seed the first y scaler only; UpdateSeries replaces the scaler
        /// from its own price series.
        /// </summary>
        public ForwardCurveChart(INativeWindow window, List<ChartBaseSeries> series) : base(window, null) {
            base.MainWindow.IsMainWindow = true;
            this.yscale.ChartScaler = new ChartMultilineScaler(series);
            this.yscale.Window = base.MainWindow;
            this.yscale.Docking = DockStyle.Right;
            this.crosshair.YPlateDock = DockStyle.Right;
            // The autoscale renderer is removed, and the zoom and scroller renderers are made
            // visible and added to the container.
            base.windowsContainer.Renderers.Remove(this.autoscaleRenderer);
            ChartZoomRenderer zoomRenderer = base.windowsContainer.zoomRenderer;
            zoomRenderer.Visible = true;
            base.windowsContainer.Renderers.Add(zoomRenderer);
            ChartScrollerRenderer scrollerRenderer = base.windowsContainer.scrollerRenderer;
            scrollerRenderer.Visible = true;
            base.windowsContainer.Renderers.Add(scrollerRenderer);
            // The titles are taken out of the renderer list before disposal, so no disposed
            // renderer is left to draw.
            base.windowsContainer.Renderers.Remove(this.leftTitle);
            base.windowsContainer.Renderers.Remove(this.bottomTitle);
            this.leftTitle.Dispose();
            this.bottomTitle.Dispose();
            // Builds ten slots (0xa). Per slot, renderers are added to MainWindow in this order:
            // three historical, fair price, price.
            for (int i = 0; i < 0xa; i++) {
                List<ForwardCurveEvnorixStyledLineRenderer> item = new List<ForwardCurveEvnorixStyledLineRenderer>();
                // Each renderer starts with an empty series built from null, so Series is never
                // null before data arrives; UpdateSeries falls back to the same placeholder for
                // unused slots.
                ForwardCurveEvnorixStyledLineRenderer renderer1 = new ForwardCurveEvnorixStyledLineRenderer(new ForwardCurveEvnorixChartXYSeries(null)) {
                    DrawCircles = true,
                    CircleType = ForwardCurveEvnorixStyledLineRendererCircleType.Triangle
                };
                item.Add(renderer1);
                base.MainWindow.Renderers.Add(renderer1);
                ForwardCurveEvnorixStyledLineRenderer renderer3 = new ForwardCurveEvnorixStyledLineRenderer(new ForwardCurveEvnorixChartXYSeries(null)) {
                    DrawCircles = true,
                    CircleType = ForwardCurveEvnorixStyledLineRendererCircleType.Cross
                };
                item.Add(renderer3);
                base.MainWindow.Renderers.Add(renderer3);
                ForwardCurveEvnorixStyledLineRenderer renderer5 = new ForwardCurveEvnorixStyledLineRenderer(new ForwardCurveEvnorixChartXYSeries(null)) {
                    DrawCircles = true,
                    CircleType = ForwardCurveEvnorixStyledLineRendererCircleType.Square
                };
                item.Add(renderer5);
                base.MainWindow.Renderers.Add(renderer5);
                this.historicalRenderers.Add(item);
                // Fair-price lines draw no markers and are told apart by the dash style set in
                // OnThemeChanged.
                ForwardCurveEvnorixStyledLineRenderer renderer7 = new ForwardCurveEvnorixStyledLineRenderer(new ForwardCurveEvnorixChartXYSeries(null)) {
                    DrawCircles = false
                };
                this.fairPriceRenderers.Add(renderer7);
                base.MainWindow.Renderers.Add(renderer7);
                // The price line keeps the renderer's default marker settings and is the only line
                // whose edits and menu requests are forwarded.
                ForwardCurveEvnorixStyledLineRenderer renderer9 = new ForwardCurveEvnorixStyledLineRenderer(new ForwardCurveEvnorixChartXYSeries(null));
                this.priceRenderers.Add(renderer9);
                base.MainWindow.Renderers.Add(renderer9);
                renderer9.OnPointModified += new Action<EvnorixStyledModifyableYAxisLineRenderer, EvnorixXYSeriesModifyableData>(this.OnRendererPointModified);
                renderer9.OnContextMenuRequested += new Func<ForwardCurveEvnorixChartXYSeries, EvnorixXYSeriesModifyableData, NativeContextMenu>(this.OnRendererContextMenuRequested);
            }
            // Ten plate items, matching the slot count that UpdateSeries and OnThemeChanged index
            // into.
            this.platesRenderer = new ForwardCurvePlatesRenderer(10);
            base.MainWindow.Renderers.Add(this.platesRenderer);
            this.platesRenderer.OnRemoveRoot += new Action<ForwardCurvePlatesRendererItem>(this.OnPlateRemoveRoot);
            this.platesRenderer.OnSettingsRoot += new Action<ForwardCurvePlatesRendererItem>(this.OnPlateSettingsRoot);
            // Called last because it colours only collections holding exactly ten entries; before
            // the loop above it would skip all of them.
            this.OnThemeChanged();
        }

        /// <summary>
        /// The item must be one of platesRenderer.Items: IndexOf gives its slot, and the price
        /// series in that slot supplies the Tag passed on.
        /// </summary>
        private void OnPlateSettingsRoot(ForwardCurvePlatesRendererItem item) {
            int index = this.platesRenderer.Items.IndexOf(item);
            ForwardCurveEvnorixChartXYSeries tag = (ForwardCurveEvnorixChartXYSeries)this.priceRenderers[index].Series;
            Action<object> action = this.settingsRoot;
            if (action != null) {
                action(tag.Tag);
            }
        }

        /// <summary>
        /// Same slot lookup as OnPlateSettingsRoot, raising OnRemoveRoot instead.
        /// </summary>
        private void OnPlateRemoveRoot(ForwardCurvePlatesRendererItem item) {
            int index = this.platesRenderer.Items.IndexOf(item);
            ForwardCurveEvnorixChartXYSeries tag = (ForwardCurveEvnorixChartXYSeries)this.priceRenderers[index].Series;
            Action<object> action = this.removeRoot;
            if (action != null) {
                action(tag.Tag);
            }
        }

        /// <summary>
        /// With several subscribers, a multicast Func returns the last one's menu; with none, null
        /// is returned and no menu is shown.
        /// </summary>
        private NativeContextMenu OnRendererContextMenuRequested(ForwardCurveEvnorixChartXYSeries series, EvnorixXYSeriesModifyableData point) {
            Func<ForwardCurveEvnorixChartXYSeries, EvnorixXYSeriesModifyableData, NativeContextMenu> func = this.contextMenuRequested;
            if (func != null) {
                return func(series, point);
            }
            return null;
        }

        /// <summary>
        /// Backing delegate for OnPointModified; edits made on any price line are relayed through
        /// it together with that line's renderer.
        /// </summary>
        private Action<EvnorixStyledModifyableYAxisLineRenderer, EvnorixXYSeriesModifyableData> pointModified;
        private void OnRendererPointModified(EvnorixStyledModifyableYAxisLineRenderer renderer, EvnorixXYSeriesModifyableData data) {
            Action<EvnorixStyledModifyableYAxisLineRenderer, EvnorixXYSeriesModifyableData> action = this.pointModified;
            if (action != null) {
                action(renderer, data);
            }
        }

        public event Action<EvnorixStyledModifyableYAxisLineRenderer, EvnorixXYSeriesModifyableData> OnPointModified {
            add {
                Action<EvnorixStyledModifyableYAxisLineRenderer, EvnorixXYSeriesModifyableData> comparand;
                Action<EvnorixStyledModifyableYAxisLineRenderer, EvnorixXYSeriesModifyableData> action3 = this.pointModified;
                do {
                    comparand = action3;
                    Action<EvnorixStyledModifyableYAxisLineRenderer, EvnorixXYSeriesModifyableData> action4 = (Action<EvnorixStyledModifyableYAxisLineRenderer, EvnorixXYSeriesModifyableData>)Delegate.Combine(comparand, value);
                    action3 = Interlocked.CompareExchange<Action<EvnorixStyledModifyableYAxisLineRenderer, EvnorixXYSeriesModifyableData>>(ref this.pointModified, action4, comparand);
                }
                while (action3 != comparand);
            }
            remove {
                Action<EvnorixStyledModifyableYAxisLineRenderer, EvnorixXYSeriesModifyableData> comparand;
                Action<EvnorixStyledModifyableYAxisLineRenderer, EvnorixXYSeriesModifyableData> action3 = this.pointModified;
                do {
                    comparand = action3;
                    Action<EvnorixStyledModifyableYAxisLineRenderer, EvnorixXYSeriesModifyableData> action4 = (Action<EvnorixStyledModifyableYAxisLineRenderer, EvnorixXYSeriesModifyableData>)Delegate.Remove(comparand, value);
                    action3 = Interlocked.CompareExchange<Action<EvnorixStyledModifyableYAxisLineRenderer, EvnorixXYSeriesModifyableData>>(ref this.pointModified, action4, comparand);
                }
                while (action3 != comparand);
            }
        }

        /// <summary>
        /// Supplies the window type that DiagramWindow casts to.
        /// </summary>
        protected override ChartWindow ChartWindowFactory(ChartPriceScaleRenderer priceScaleRenderer, ChartToolRenderer toolsRenderer) => 
            new EvnorixChartDiagramWindow(priceScaleRenderer, toolsRenderer);

        protected override ChartScrollerRenderer ChartScrollerRendererFactory(IScrollableChart chart, IModifierKeys modifiersKey) => 
            new EvnorixDiagramScrollerRenderer(chart, modifiersKey, this.timeScaleRendererSettings);

        /// <summary>
        /// Every series gets an XY converter tied to the diagram window, with Shifted set.
        /// </summary>
        protected override IPointsConverter PointsCoverterFactory(ISeries series) => 
            new PointsCoverterXY(this.DiagramWindow) { Shifted = true };

        /// <summary>
        /// The horizontal scale is a discrete numeric scale bound to the main window.
        /// </summary>
        protected override ChartNumberHorizontalScaleRenderer TimeRendererFactory(ChartNumberScaleRendererSettings settings) => 
            new ChartNumberHorizontalDiscreteScaleRenderer(settings) { Window = MainWindow };

        /// <summary>
        /// When priceSeries is non-null, timeSerie, fairPriceSeries, historicalSeries and
        /// fairPricesVisible must be non-null. historicalSeries needs an entry with three series
        /// for each price series, and fairPricesVisible one flag per fair series. Series beyond the
        /// tenth are ignored.
        /// </summary>
        public void UpdateSeries(ForwardCurveEvnorixChartXYSeries timeSerie, List<ForwardCurveEvnorixChartXYSeries> priceSeries, List<ForwardCurveEvnorixChartXYSeries> fairPriceSeries, List<List<ForwardCurveEvnorixChartXYSeries>> historicalSeries, List<bool> fairPricesVisible) {
            this.hasCorrectData = (priceSeries != null) && (priceSeries.Count > 0);
            // A null list only forces a redraw: the renderers keep their old series, but
            // hasCorrectData is now false, so the hover box is hidden.
            if (priceSeries == null) {
                this.bg.IsDirty = true;
            }
            else {
                // The x range comes from timeSerie alone, before the scalers are swapped.
                this.UpdateXRange(this.DiagramWindow, timeSerie);
                // The y scaler is built over the price series only, not over the fair-price or
                // historical series.
                this.yscale.ChartScaler = new ChartMultilineScaler(new List<ChartBaseSeries>(priceSeries));
                this.xscale.Series = timeSerie;
                this.crosshair.Series = timeSerie;
                for (int i = 0; i < 0xa; i++) {
                    bool flag = false;
                    if (priceSeries.Count > i) {
                        // Reads the plate's Visible flag only; this slot has a series, so its plate
                        // is unhidden further down in the same pass. The fair-price
                        // and historical lines reuse this flag, so they never show without their
                        // price line.
                        flag = this.platesRenderer.Items[i].Visible;
                        this.priceRenderers[i].Series = priceSeries[i];
                        this.priceRenderers[i].Visible = flag;
                    }
                    else {
                        this.priceRenderers[i].Series = new ForwardCurveEvnorixChartXYSeries(null);
                        this.priceRenderers[i].Visible = false;
                    }
                    // Example: fairPricesVisible[i] true with the slot's plate flag false leaves
                    // the fair line hidden, because the two are ANDed.
                    if (fairPriceSeries.Count > i) {
                        this.fairPriceRenderers[i].Series = fairPriceSeries[i];
                        this.fairPriceRenderers[i].Visible = fairPricesVisible[i] & flag;
                    }
                    else {
                        this.fairPriceRenderers[i].Series = new ForwardCurveEvnorixChartXYSeries(null);
                        this.fairPriceRenderers[i].Visible = false;
                    }
                    if (priceSeries.Count > i) {
                        this.historicalRenderers[i][0].Series = historicalSeries[i][0];
                        this.historicalRenderers[i][0].Visible = flag;
                        this.historicalRenderers[i][1].Series = historicalSeries[i][1];
                        this.historicalRenderers[i][1].Visible = flag;
                        this.historicalRenderers[i][2].Series = historicalSeries[i][2];
                        this.historicalRenderers[i][2].Visible = flag;
                    }
                    else {
                        this.historicalRenderers[i][0].Series = new ForwardCurveEvnorixChartXYSeries(null);
                        this.historicalRenderers[i][0].Visible = false;
                        this.historicalRenderers[i][1].Series = new ForwardCurveEvnorixChartXYSeries(null);
                        this.historicalRenderers[i][1].Visible = false;
                        this.historicalRenderers[i][2].Series = new ForwardCurveEvnorixChartXYSeries(null);
                        this.historicalRenderers[i][2].Visible = false;
                    }
                    // The plate caption is the price series' text; plates of unused slots are
                    // hidden rather than cleared.
                    if (priceSeries.Count > i) {
                        this.platesRenderer.Items[i].Text = priceSeries[i].text;
                        this.platesRenderer.Items[i].Hidden = false;
                    }
                    else {
                        this.platesRenderer.Items[i].Hidden = true;
                    }
                }
                // Marks the background dirty after all slots are set, so the redraw sees a
                // consistent state.
                this.UpdateHoverState();
                this.bg.IsDirty = true;
            }
        }

        private void UpdateHoverState() {
        }

        /// <summary>
        /// Takes the first and last x of the series as the total range, which assumes x ascending.
        /// Both bounds start null, so the comparisons always take the two values. Example: x values
        /// 3, 5, 12 give total 3..12; an empty series gives 0..0.
        /// </summary>
        private void UpdateXRange(EvnorixChartDiagramWindow wind, ChartBaseSeries serie) {
            double? number = null;
            double? num2 = null;
            if (serie.Count > 0) {
                double val = serie.GetValue(0, 0);
                double num4 = serie.GetValue(serie.Count - 1, 0);
                number = (number == null || number > val) ? val : number;
                num2 = (num2 == null || num2 < num4) ? num4 : num2;
            }
            wind.FminXTotal = number.GetValueOrDefault();
            wind.FmaxXTotal = num2.GetValueOrDefault();
            // A collapsed visible range, for example 0..0 before any data, or one lying wholly
            // outside the total, is widened to the full range. Then the visible range is clamped
            // inside the total. Example: total 3..12 with visible 5..20 becomes 5..12.
            if (wind.FminFloatX == wind.FmaxFloatX || wind.FmaxFloatX <= wind.FminXTotal || wind.FminFloatX >= wind.FmaxXTotal) {
                wind.FminFloatX = wind.FminXTotal;
                wind.FmaxFloatX = wind.FmaxXTotal;
            }
            wind.FminFloatX = Math.Max(wind.FminFloatX, wind.FminXTotal);
            wind.FmaxFloatX = Math.Min(wind.FmaxFloatX, wind.FmaxXTotal);
        }

        /// <summary>
        /// Converts the gap between the new right edge and the current FmaxFloatX into pixels.
        /// Example: FmaxFloatX 10, newI1 12, XScale 5 gives MoveX(10).
        /// </summary>
        public override bool CheckAndSeti1(double newI1) => 
            base.MainWindow.MoveX((newI1 - this.DiagramWindow.FmaxFloatX) * base.MainWindow.XScale);

        /// <summary>
        /// The window is reset when axis is AllAxis, and again whenever the AxisOverlayY bits are
        /// not all set. A value other than AllAxis that has those bits set resets nothing. A null
        /// yscale passes a null scaler.
        /// </summary>
        public void ResetScales(AxisTypes axis = AxisTypes.AllAxis) {
            IChartScaler chartScaler = this.yscale?.ChartScaler;
            if (axis == AxisTypes.AllAxis) {
                this.DiagramWindow.ResetScales(chartScaler);
            }
            if ((axis & AxisTypes.AxisOverlayY) != AxisTypes.AxisOverlayY) {
                this.DiagramWindow.ResetScales(chartScaler);
            }
        }

        public override bool HasCorrectData =>
            this.hasCorrectData;

        public override void OnThemeChanged() {
            // Exactly ten colours, indexed by slot number. The Count == 0xa guards keep the index
            // inside this array and skip lists that are not yet filled.
            Color[] colorArray = new Color[] { Application.Instance.Themes.SelectedTheme.Link1Color, Application.Instance.Themes.SelectedTheme.Link2Color, Application.Instance.Themes.SelectedTheme.Link3Color, Application.Instance.Themes.SelectedTheme.Link4Color, Application.Instance.Themes.SelectedTheme.Link5Color, Application.Instance.Themes.SelectedTheme.ActiveTextColor, Application.Instance.Themes.SelectedTheme.AccentTextColor, Application.Instance.Themes.SelectedTheme.PrimaryTextColor, Application.Instance.Themes.SelectedTheme.BuyColor, Application.Instance.Themes.SelectedTheme.SellColor };
            if ((this.priceRenderers != null) && (this.priceRenderers.Count == 0xa)) {
                for (int j = 0; j < this.priceRenderers.Count; j++) {
                    // Price lines are solid with width 2; fair lines are dashed and historical
                    // lines dotted, both width 1, all in the slot colour.
                    this.priceRenderers[j].ColorStyleWidth = new ColorStyleWidth(colorArray[j], TradingPlatform.BusinessLayer.LineStyle.Solid, 2);
                }
            }
            if ((this.fairPriceRenderers != null) && (this.fairPriceRenderers.Count == 0xa)) {
                for (int k = 0; k < this.fairPriceRenderers.Count; k++) {
                    this.fairPriceRenderers[k].ColorStyleWidth = new ColorStyleWidth(colorArray[k], TradingPlatform.BusinessLayer.LineStyle.Dash, 1);
                }
            }
            if ((this.historicalRenderers != null) && (this.historicalRenderers.Count == 0xa)) {
                for (int m = 0; m < this.historicalRenderers.Count; m++) {
                    this.historicalRenderers[m][0].ColorStyleWidth = new ColorStyleWidth(colorArray[m], TradingPlatform.BusinessLayer.LineStyle.Dot, 1);
                    this.historicalRenderers[m][1].ColorStyleWidth = new ColorStyleWidth(colorArray[m], TradingPlatform.BusinessLayer.LineStyle.Dot, 1);
                    this.historicalRenderers[m][2].ColorStyleWidth = new ColorStyleWidth(colorArray[m], TradingPlatform.BusinessLayer.LineStyle.Dot, 1);
                }
            }
            if ((this.platesRenderer != null) && (this.platesRenderer.Items.Count == 0xa)) {
                for (int n = 0; n < this.platesRenderer.Items.Count; n++) {
                    this.platesRenderer.Items[n].Color = colorArray[n];
                }
            }
            base.OnThemeChanged();
        }

        public override void Dispose() {
            base.Dispose();
        }

        /// <summary>
        /// Places the x scale in an 18-pixel (0x12) strip starting at the main window's bottom edge
        /// before the base draws it. The hover box is drawn last, so it sits above everything else.
        /// </summary>
        protected override void DrawBitmap(Graphics gr) {
            if ((this.xscale != null) && (base.MainWindow != null)) {
                this.xscale.Rectangle = new System.Drawing.Rectangle(base.MainWindow.ClientRectangle.X, base.MainWindow.ClientRectangle.Bottom - 1, base.MainWindow.ClientRectangle.Width, 0x12);
            }
            base.DrawBitmap(gr);
            this.DrawHoverInfo(gr);
        }

        /// <summary>
        /// For each visible slot, looks up the point at the mouse's data x in the price, fair and
        /// three historical series. A row is made only when the price series has a point there.
        /// Without mouse arguments x stays 0.0.
        /// </summary>
        private void DrawHoverInfo(Graphics gr) {
            if (this.HasCorrectData && this.MouseIn) {
                double x = 0.0;
                if (this.mouseNativeEventArgs != null) {
                    x = base.MainWindow.PointsConverter.GetDataX(this.mouseNativeEventArgs.X);
                }
                Font regular13F = Resources.Fonts.Regular13F;
                List<HoverInfoItem> list = new List<HoverInfoItem>();
                // Text rows start at y 25 (0x19) and step by 20. Example: three rows draw at y 25,
                // 45 and 65 inside a box from y 20 that is 65 pixels high.
                int num = 0x19;
                int a = int.MinValue;
                for (int i = 0; i < this.priceRenderers.Count; i++) {
                    if (this.priceRenderers[i].Visible) {
                        ForwardCurveEvnorixChartXYSeries series = (ForwardCurveEvnorixChartXYSeries)this.priceRenderers[i].Series;
                        ForwardCurveEvnorixChartXYSeries series2 = (ForwardCurveEvnorixChartXYSeries)this.fairPriceRenderers[i].Series;
                        ForwardCurveEvnorixChartXYSeries series3 = (ForwardCurveEvnorixChartXYSeries)this.historicalRenderers[i][0].Series;
                        ForwardCurveEvnorixChartXYSeries series4 = (ForwardCurveEvnorixChartXYSeries)this.historicalRenderers[i][1].Series;
                        ForwardCurveEvnorixChartXYSeries series5 = (ForwardCurveEvnorixChartXYSeries)this.historicalRenderers[i][2].Series;
                        EvnorixXYSeriesData data = series.FindXYDataByValue(x);
                        EvnorixXYSeriesData data2 = series2.FindXYDataByValue(x);
                        EvnorixXYSeriesData data3 = series3.FindXYDataByValue(x);
                        EvnorixXYSeriesData data4 = series4.FindXYDataByValue(x);
                        EvnorixXYSeriesData data5 = series5.FindXYDataByValue(x);
                        if (data != null) {
                            string last = g.qf.낚냄() + ((data != null) ? data.yStr : g.qf.낭냔());
                            string fairPrice = g.qf.낚냋() + ((data2 != null) ? data2.yStr : g.qf.낭냔());
                            // A historical part is left out entirely when its point is missing or
                            // its value is NaN; the fair part falls back to a g.qf string instead.
                            string historyPrice = ((data3 != null) && !double.IsNaN(data3.y)) ? (g.qf.냝() + this.History1Label + g.qf.낭넉() + data3.yStr) : string.Empty;
                            string str5 = ((data4 != null) && !double.IsNaN(data4.y)) ? (g.qf.냝() + this.History2Label + g.qf.낭넉() + data4.yStr) : string.Empty;
                            string str6 = ((data5 != null) && !double.IsNaN(data5.y)) ? (g.qf.냝() + this.History3Label + g.qf.낭넉() + data5.yStr) : string.Empty;
                            // The price series' points must be EvnorixXYSeriesModifyableData,
                            // because the cast is needed to read xStr.
                            string name = (data != null) ? ((EvnorixXYSeriesModifyableData)data).xStr : g.qf.낭냔();
                            HoverInfoItem item = new HoverInfoItem {
                                Name = name,
                                Last = last,
                                FairPrice = fairPrice,
                                HistoryPrice1 = historyPrice,
                                HistoryPrice2 = str5,
                                HistoryPrice3 = str6,
                                Color = this.priceRenderers[i].ColorStyleWidth.Color
                            };
                            list.Add(item);
                            // The box width is the widest measured row.
                            a = Math.Max(a, item.MeasureWidth(gr, regular13F));
                        }
                    }
                }
                System.Drawing.Rectangle rect = new System.Drawing.Rectangle(5, num - 5, a, list.Count * 20 + 5);
                // Alpha 200 keeps the curves faintly visible under the box.
                gr.FillRectangle(new SolidBrush(Color.FromArgb(200, Application.Instance.Themes.SelectedTheme.SecondaryBackColor)), rect);
                for (int j = 0; j < list.Count; j++) {
                    HoverInfoItem item = list[j];
                    // Text starts at x 15, ten pixels inside the box's left edge at x 5, in the
                    // price line's colour.
                    gr.DrawString(item.Name + item.Last + item.FairPrice + item.HistoryPrice1 + item.HistoryPrice2 + item.HistoryPrice3, Resources.Fonts.Regular13F, new SolidBrush(item.Color), 15f, (float)num);
                    num += 20;
                }
            }
        }

        /// <summary>
        /// A redraw is forced because the hover box depends on MouseIn, which changes on leave.
        /// </summary>
        public override void ProcessMouseLeave(NativeMouseEventArgs e) {
            base.ProcessMouseLeave(e);
            this.UpdateHoverState();
            this.bg.IsDirty = true;
        }

        /// <summary>
        /// The stored arguments are read by DrawHoverInfo on the next paint, so every move requests
        /// a redraw.
        /// </summary>
        public override bool ProcessMouseMove(ChartMouseNativeEventArgs e) {
            this.mouseNativeEventArgs = e;
            this.UpdateHoverState();
            if (this.MouseState != ChartMouseState.Moving) {
                e.NeedRedraw = true;
            }
            else {
                // While dragging, the chart pans by the pixel change since the last event. The x
                // delta is reversed. Example: last x 100, now 120 gives MoveX(-20). Resetting
                // lastMouseDownState makes each delta incremental.
                double offsetX = this.lastMouseDownState.X - e.X;
                base.MainWindow.MoveX(offsetX);
                double offsetY = e.Location.Y - this.lastMouseDownState.Y;
                base.MainWindow.MoveY(offsetY);
                this.lastMouseDownState = e.Location;
                this.UpdateCursor(e);
                e.NeedRedraw = true;
            }
            return base.ProcessMouseMove(e);
        }

        /// <summary>
        /// Checked in order: zoom control, then plot or x scale (reset all), then y scale (reset
        /// and switch to manual scaling). Anywhere else the click is not handled.
        /// </summary>
        public override bool ProcessMouseDoubleClick(ChartMouseNativeEventArgs e) {
            if (base.windowsContainer.zoomRenderer.Rectangle.Contains(e.Location)) {
                base.windowsContainer.zoomRenderer.ProcessMouseDoubleClick(e);
                return true;
            }
            if (base.MainWindow.Rectangle.Contains(e.Location) || this.xscale.Rectangle.Contains(e.Location)) {
                this.ResetScales(AxisTypes.AllAxis);
                e.NeedRedraw = true;
                return true;
            }
            if (!this.yscale.Rectangle.Contains(e.Location)) {
                return false;
            }
            this.ResetScales(AxisTypes.AxisX | AxisTypes.AxisY);
            base.MainWindow.ScaleBehavior = ChartWindowScaleBehavior.Manual;
            e.NeedRedraw = true;
            return true;
        }

        public override bool ProcessMouseWheel(NativeMouseEventArgs e) {
            System.Drawing.Rectangle clientRectangle = base.MainWindow.ClientRectangle;
            if (clientRectangle.Contains(e.Location)) {
                // Example: Delta 120 over a width of 600 gives zoomArg -0.1, so the step scales
                // with the wheel delta and shrinks on wider windows.
                double zoomArg = (-((double)e.Delta) / 2.0) / ((double)clientRectangle.Width);
                base.MainWindow.ZoomToCursor(zoomArg, e.Location);
                return true;
            }
            // Wheel events outside the plot area go to the base handling.
            return base.ProcessMouseWheel(e);
        }

        /// <summary>
        /// One hover row. Its parts are joined in the same order for measuring and drawing, so the
        /// measured width matches the drawn text.
        /// </summary>
        private class HoverInfoItem {
            private string name;
            private string last;
            private string fairPrice;
            private string historyPrice1;
            private string historyPrice2;
            private string historyPrice3;
            private System.Drawing.Color color;

            public string Name {
                get => this.name;
                set => this.name = value;
            }

            public string Last {
                get => this.last;
                set => this.last = value;
            }

            public string FairPrice {
                get => this.fairPrice;
                set => this.fairPrice = value;
            }

            public string HistoryPrice1 {
                get => this.historyPrice1;
                set => this.historyPrice1 = value;
            }

            public string HistoryPrice2 {
                get => this.historyPrice2;
                set => this.historyPrice2 = value;
            }

            public string HistoryPrice3 {
                get => this.historyPrice3;
                set => this.historyPrice3 = value;
            }

            public System.Drawing.Color Color {
                get => this.color;
                set => this.color = value;
            }

            /// <summary>
            /// The width is truncated to int, and 10 pixels are added as padding.
            /// </summary>
            public int MeasureWidth(Graphics gr, Font font) => 
                ((int)gr.MeasureString(this.Name + this.Last + this.FairPrice + this.HistoryPrice1 + this.HistoryPrice2 + this.HistoryPrice3, font).Width) + 10;
        }
    }
}
