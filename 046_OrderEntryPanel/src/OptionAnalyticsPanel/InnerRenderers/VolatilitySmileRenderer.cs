/*
 * Draws a volatility smile chart of implied volatility against strike for option series. A toolbar
 * with a series selector button and a put/call mode combo box sits above the chart in the same
 * layout cell. Callers register strikes per series with AddStrikesForSeries, call Tick to
 * recompute each strike's IV from a price model, and pass an at-the-money price to
 * UpdateChartData, which rebuilds one chart series per registered series. Underlier data is pulled
 * through the RequestChartCalculationsData event on each redraw. Initialize must run before
 * PutCallMode or State are set, and ClearAll or Dispose detaches the per-strike symbol handlers.
 */
using OptionAnalyticsPanel.Business;
using OptionAnalyticsPanel.Renderers;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Text;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Options;
using TradingPlatform.PresentationLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.FAS.Layout;
using TradingPlatform.PresentationLayer.Plugins.WatchlistPanel;
using TradingPlatform.PresentationLayer.Renderers;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using TradingPlatform.PresentationLayer.Renderers.Toolbar;
using TradingPlatform.PresentationLayer.ViewControllers;

namespace OptionAnalyticsPanel.InnerRenderers
{
    /// <summary>
    /// Keeps the per-series strike data, the selection state and the put/call mode, and raises
    /// events when the selection or the strike count changes.
    /// </summary>
    public class VolatilitySmileRenderer : GroupRenderer, IOptionAnalyticsData
    {
        private const string DOT_GLYPH_CODE = "\uE966";

        public override bool Visible
        {
            get { return base.Visible; }
            // Passes visibility to the chart and toolbar layouts too, so hiding the group hides
            // both children.
            set
            {
                base.Visible = value;
                volatilitySmileChart.Layout.Visible = value;
                volatilitySmileToolbar.Layout.Visible = value;
            }
        }

        /// <summary>
        /// Width comes from the chart, and height adds the fixed toolbar strip; for example, a 300
        /// px tall chart reports 327.
        /// </summary>
        public override Size Size => new Size(volatilitySmileChart.Bounds.Size.Width, volatilitySmileChart.Bounds.Height + CHART_TOOLBAR_HEIGHT_PX);

        public VolatilitySmileRenderer(INativeWindow window) : base(window) { }

        private TradingPlatform.PresentationLayer.Plugins.Renderers.VolatilitySmileChart.VolatilitySmileChart volatilitySmileChart;
        private TradingPlatform.PresentationLayer.Renderers.Toolbar.ToolBarRenderer volatilitySmileToolbar;
        /// <summary>
        /// Fixed toolbar strip height, used both by Size and by the toolbar layout height in
        /// OnLayoutUpdated.
        /// </summary>
        private const int CHART_TOOLBAR_HEIGHT_PX = 27;
        private ToolBarSerieSelectorButtonItem seriesSelectButtonRenderer;
        private ToolbarRendererComboBoxItem putCallComboBoxItem;

        private OptionAnalyticsPutCallMode putCallMode;

        public override void Initialize()
        {
            base.Initialize();

            // The chart starts with one placeholder XY series, and each UpdateChartData call
            // replaces its series.
            volatilitySmileChart = new TradingPlatform.PresentationLayer.Plugins.Renderers.VolatilitySmileChart.VolatilitySmileChart(Window, new List<ChartBaseSeries>()
            {
                new EvnorixChartXYSeries()
            });
            volatilitySmileChart.OnThemeChanged();


            volatilitySmileToolbar = new ToolBarRenderer(Window);
            volatilitySmileToolbar.Initialize();
            volatilitySmileToolbar.Padding = new NativeThickness(5, 3, 0, 2);

            // The selector button is built with this renderer; its text starts as the localized
            // None and UpdateTextButton refreshes it at once.
            volatilitySmileToolbar.AddItem(seriesSelectButtonRenderer = new ToolBarSerieSelectorButtonItem(this)
            {
                Width = 195,
                Height = 20,
                TextCorrectionY = -2,
                FontBrush = new SolidBrush(Color.FromArgb(186, 199, 215)),
                FontBrushDisabled = new SolidBrush(Color.FromArgb(83, 92, 101)),
                ContentType = ToolBarRendererButtonItemContentType.WithText,
                Text = loc._("None"),
                Padding = 5
            });

            seriesSelectButtonRenderer?.UpdateTextButton();

            volatilitySmileToolbar.AddItem(putCallComboBoxItem = new ToolbarRendererComboBoxItem() { Height = 20, Width = 95, TextCorrectionY = -2, Padding = 5, HorizontalAligment = ToolBarRendererBaseItemHorizontalAligment.Left, Items = OptionAnalyticsUtils.GetLocalizedPutCallModes() });
            // Picking a combo entry writes PutCallMode, which redraws the chart.
            putCallComboBoxItem.ValueChanged += PutCallComboItem_ValueChanged;

            // Set only after the combo exists, because the setter writes the combo's selection;
            // with no selection yet the setter always runs and selects the Call entry.
            PutCallMode = OptionAnalyticsPutCallMode.Call;
            // Set after the selector button and chart exist, because the State setter uses both.
            State = OptionDeskState.NoData;
        }

        public override void OnThemeChanged()
        {
            base.OnThemeChanged();

            // Redraws with the last stored ATM price and keeps the current axis scales.
            UpdateChartData(double.NaN, false);
        }

        public override IList<SettingItem> Settings
        {
            get
            {
                return base.Settings;
            }
            set
            {
                base.Settings = value;
            }
        }

        /// <summary>
        /// Places toolbar and chart in the same grid cell and spans, with the toolbar pinned to the
        /// top at the fixed height; each takes its own margin from the position. Either part is
        /// skipped if Initialize has not created it.
        /// </summary>
        internal void OnLayoutUpdated(OptionAnalyticsRendererPosition volatitilySmilePosition)
        {
            if (volatilitySmileToolbar != null)
            {
                volatilitySmileToolbar.Layout.VerticalAlignment = NativeVerticalAlignment.Top;
                volatilitySmileToolbar.Layout.Height = CHART_TOOLBAR_HEIGHT_PX;
                volatilitySmileToolbar.Layout.Column = volatitilySmilePosition.Column;
                volatilitySmileToolbar.Layout.ColumnSpan = volatitilySmilePosition.ColumnSpan;
                volatilitySmileToolbar.Layout.Row = volatitilySmilePosition.Row;
                volatilitySmileToolbar.Layout.RowSpan = volatitilySmilePosition.RowSpan;
                volatilitySmileToolbar.Layout.Margin = volatitilySmilePosition.ToolbarMargin;
            }

            if (volatilitySmileChart != null)
            {
                volatilitySmileChart.Layout.Column = volatitilySmilePosition.Column;
                volatilitySmileChart.Layout.ColumnSpan = volatitilySmilePosition.ColumnSpan;
                volatilitySmileChart.Layout.Row = volatitilySmilePosition.Row;
                volatilitySmileChart.Layout.RowSpan = volatitilySmilePosition.RowSpan;
                volatilitySmileChart.Layout.Margin = volatitilySmilePosition.Margin;
            }
        }

        public override void Dispose()
        {
            // Strike data is disposed first, so its symbol event handlers are detached before the
            // base and child renderers go away.
            ClearAll();

            base.Dispose();

            volatilitySmileChart?.Dispose();
            volatilitySmileToolbar?.Dispose();
        }

        public override void Localize()
        {
            if (seriesSelectButtonRenderer != null)
            {
                seriesSelectButtonRenderer.Tooltip = loc._("Select visible series and strikes");
            }

            base.Localize();
        }

        /// <summary>
        /// Reads the chosen entry's integer value as the mode; if it equals the current mode and
        /// the combo has a selection, the setter does nothing.
        /// </summary>
        private void PutCallComboItem_ValueChanged()
        {
            PutCallMode = (OptionAnalyticsPutCallMode)putCallComboBoxItem.SelectedItem.Value;
        }

        /// <summary>
        /// Supplies the underlier data for each redraw; with no handler, or a null result,
        /// UpdateChartData returns without drawing.
        /// </summary>
        public event Func<ChartCalculationsData> RequestChartCalculationsData;

        public OptionAnalyticsPutCallMode PutCallMode
        {
            get { return putCallMode; }
            set
            {
                // Runs on a real change, or whenever the combo has no selection, so the first
                // assignment always syncs the combo.
                if (putCallMode != value || (putCallComboBoxItem?.SelectedItem == null))
                {
                    putCallMode = value;

                    // Reassigns the combo only when its value differs, so a change that came from
                    // the combo itself does not set the selection again.
                    if (putCallComboBoxItem?.SelectedItem == null || (int)putCallComboBoxItem?.SelectedItem?.Value != (int)value)
                    {
                        putCallComboBoxItem.SelectedItem = OptionAnalyticsUtils.GetLocalizedPutCallModes().FirstOrDefault(c => c.Value.Equals((int)value));
                    }

                    // A mode change redraws with the stored ATM price and resets the axis scales.
                    UpdateChartData(double.NaN, true);
                }
            }
        }

        /// <summary>
        /// Last ATM price passed in; it stays 0 until a number is given.
        /// </summary>
        private double prevATM;

        /// <summary>
        /// A NaN argument means reuse prevATM, and any other value is stored for later redraws from
        /// OnThemeChanged, PutCallMode and Tick.
        /// </summary>
        public void UpdateChartData(double atmPrice = double.NaN, bool resetScale = true)
        {
            if (double.IsNaN(atmPrice))
            {
                atmPrice = prevATM;
            }
            else
            {
                prevATM = atmPrice;
            }

            try
            {

                var chartCalculationsData = RequestChartCalculationsData?.Invoke();
                if (chartCalculationsData == null)
                    return;

                var chart = chartCalculationsData.Underlier;
                var la = chart.FindVariableTick(chart.Last);
                // Strike axis precision comes from the underlier's variable tick for its last
                // price, or 5 if none is found.
                this.volatilitySmileChart.XPrecision = la?.Precision ?? 5;

                // Builds one new XY series per entry in data, named after its option series, so
                // every registered series is drawn.
                var series = new List<ChartBaseSeries>();


                foreach (var kv in data)
                {
                    var s = new EvnorixChartXYSeries();
                    s.text = kv.Key.VisualName;
                    series.Add(s);

                    List<VolatilitySmileSerieData> items = kv.Value;

                    for (int i = 0; i < items.Count; i++)
                    {
                        var item = items[i];
                        // Put mode skips calls and Call mode skips puts here; any other mode keeps
                        // both types.
                        if (PutCallMode != OptionAnalyticsPutCallMode.Put || item.Symbol.OptionType != OptionType.Call)
                        {
                            if (PutCallMode != OptionAnalyticsPutCallMode.Call || item.Symbol.OptionType != OptionType.Put)
                            {
                                // In the default mode, puts struck below the ATM price and calls
                                // struck above it are dropped. With ATM 100, a 95 put and a 105
                                // call are skipped while a 105 put and a 95 call stay. While
                                // prevATM is still 0, every call with a positive strike is
                                // dropped.
                                if (PutCallMode == default(OptionAnalyticsPutCallMode)
                                    && ((item.Symbol.OptionType == OptionType.Put && item.Symbol.StrikePrice < atmPrice) ||
                                    (item.Symbol.OptionType == OptionType.Call && item.Symbol.StrikePrice > atmPrice)))
                                    continue;

                                // IV at or below 0.00001 is plotted as NaN and labelled N/A;
                                // otherwise it is shown as a percent, so 0.2534 becomes 25.34 with
                                // the label 25.34%.
                                double iv = item.IV;
                                if (iv <= 0.00001)
                                    iv = double.NaN;
                                else
                                    iv *= 100;
                                s.data.Add(new EvnorixXYSeriesModifyableData(item.Symbol.StrikePrice, iv)
                                {
                                    xStr = item.Symbol.FormatPrice(item.Symbol.StrikePrice),
                                    yStr = double.IsNaN(iv) ? "N/A" : iv.ToString("N2") + "%"

                                });
                            }
                        }
                    }
                }



                volatilitySmileChart.UpdateSeries(series);

                // Scales are reset only when asked; Tick and OnThemeChanged pass false and keep
                // the current scales.
                if (resetScale)
                    volatilitySmileChart.ResetScales(AxisTypes.None | AxisTypes.Left | AxisTypes.Top);

            }
            catch (Exception e)
            {
                // A failure is logged, and if it happens before UpdateSeries the chart keeps its
                // previous series.
                Core.Instance.Loggers.Log(e);
            }
        }


        public event Action OnSelectedSeriesChanged;
        public event Action OnStrikesCountChanged;

        /// <summary>
        /// When true, the StrikesCount and SelectedSeries setters raise their change events.
        /// </summary>
        private bool callEvents = true;

        /// <summary>
        /// Starts at int.MaxValue, so the first ValidateStrikesCount call takes the default count.
        /// </summary>
        private int strikesCount = int.MaxValue;
        /// <summary>
        /// Each set refreshes the button text and raises OnStrikesCountChanged, even when the value
        /// is unchanged.
        /// </summary>
        public int StrikesCount
        {
            get { return strikesCount; }
            set 
            { 
                strikesCount = value;
                seriesSelectButtonRenderer?.UpdateTextButton();
                if (callEvents)
                {
                    OnStrikesCountChanged?.Invoke();
                }
            }
        }

        public IList<OptionSerie> series = new List<OptionSerie>();
        public IList<OptionSerie> Series
        {
            get
            {
                return series;
            }
            set
            {
                try
                {
                    // Replacing the list selects only its first series, or none for a null or
                    // empty list, which goes through SelectedSeries and its event; any exception
                    // here is swallowed.
                    series = value;
                    SelectedSeries = value == null || !value.Any() ? new List<OptionSerie>() : new List<OptionSerie>() { value.First() };
                    seriesSelectButtonRenderer?.UpdateTextButton();
                }
                catch { }
            }
        }

        private OptionDeskState state = OptionDeskState.NoData;
        public OptionDeskState State
        {
            get { return state; }
            // Each listed state shows the selector and sets the chart's no-data texts, and Normal
            // clears them. Any other value keeps the previous texts. The chart buffer is redrawn
            // in every case.
            set
            {
                state = value;

                switch (state)
                {
                    case OptionDeskState.Normal:
                        seriesSelectButtonRenderer.Visible = true;
                        volatilitySmileChart.NoDataMessage = string.Empty;
                        volatilitySmileChart.NoDataDescription = string.Empty;
                        break;
                    case OptionDeskState.Loading:
                        seriesSelectButtonRenderer.Visible = true;
                        volatilitySmileChart.NoDataMessage = "Data is loading";
                        volatilitySmileChart.NoDataDescription = "Please wait while loading options data";
                        break;
                    case OptionDeskState.NoData:
                        seriesSelectButtonRenderer.Visible = true;
                        volatilitySmileChart.NoDataMessage = "No data to show";
                        volatilitySmileChart.NoDataDescription = "Please select another symbol";
                        break;
                    case OptionDeskState.NoSelectedData:
                        seriesSelectButtonRenderer.Visible = true;
                        volatilitySmileChart.NoDataMessage = "No data to show";
                        volatilitySmileChart.NoDataDescription = "Please select options serie";
                        break;
                    default:
                        break;
                }

                seriesSelectButtonRenderer?.UpdateTextButton();
                volatilitySmileChart.RedrawBuffer();
            }
        }

        private List<OptionSerie> _selectedSeries = new List<OptionSerie>();
        public List<OptionSerie> SelectedSeries
        {
            get
            {
                return _selectedSeries;
            }
            // Every set refreshes the button text and raises OnSelectedSeriesChanged, also when
            // the same list is set again.
            set
            {
                _selectedSeries = value;
                seriesSelectButtonRenderer?.UpdateTextButton();
                if (callEvents)
                {
                    OnSelectedSeriesChanged?.Invoke();
                }
            }
        }

        /// <summary>
        /// Strike data per option series, filled by AddStrikesForSeries and read by Tick and
        /// UpdateChartData.
        /// </summary>
        private Dictionary<OptionSerie, List<VolatilitySmileSerieData>> data = new();

        /// <summary>
        /// Disposes every strike entry, which detaches its symbol handlers, and logs any failure.
        /// The dictionary is emptied even if disposing threw.
        /// </summary>
        public void ClearAll()
        {
            try
            {
                foreach (var kv in data)
                {
                    foreach (var d in kv.Value)
                    {
                        d.Dispose();
                    }
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }

            data.Clear();
        }

        /// <summary>
        /// Wraps each strike symbol in a new entry and stores the list under the series, replacing
        /// any list already held for that series.
        /// </summary>
        public void AddStrikesForSeries(IList<Symbol> strikes, OptionSerie serie, TradingPlatform.BusinessLayer.Symbol underlier)
        {
            var lst = new List<VolatilitySmileSerieData>();

            for (int i = 0; i < strikes.Count; i++)
            {
                lst.Add(new VolatilitySmileSerieData(strikes[i]));
            }

            data[serie] = lst;

        }

        /// <summary>
        /// Recomputes every strike's IV from the price model with the given price type and rate,
        /// then redraws with the stored ATM price and keeps the scales.
        /// </summary>
        public void Tick(PriceModel priceModel, OptionPriceType optionPriceType, double int_Rate)
        {
            try
            {
                foreach (var simbolLevelDataItem in data)
                {
                    var symbolLevelData = simbolLevelDataItem.Value;

                    for (int i = 0; i < symbolLevelData.Count; i++)
                    {
                        var item = symbolLevelData[i];
                        item.IV = priceModel.IV(item.Symbol, optionPriceType, int_Rate, 0);
                    }


                }

                UpdateChartData(prevATM, false);
            }
            catch (Exception e)
            {
                Core.Instance.Loggers.Log(e);
            }
        }

        /// <summary>
        /// Lowers the strike count to the default if it is larger, and ignores negative defaults.
        /// For example, MaxValue with default 10 gives 10, while 5 with default 10 stays 5. Because
        /// the field is written directly, no event fires and the button text is not refreshed.
        /// </summary>
        public void ValidateStrikesCount(int defaultStrikesCount)
        {
            if(defaultStrikesCount < 0)
                return;

            strikesCount = Math.Min(strikesCount, defaultStrikesCount);
        }
    }

    /// <summary>
    /// Holds one strike symbol and its latest IV, with handlers attached to the symbol's last,
    /// quote and day bar events until disposed.
    /// </summary>
    class VolatilitySmileSerieData : IDisposable
    {
        public VolatilitySmileSerieData(Symbol symbol)
        {
            Symbol = symbol;
            this.Symbol.NewLast += Symbol_NewLast;
            this.Symbol.NewQuote += Symbol_NewQuote;
            this.Symbol.NewDayBar += Symbol_NewDayBar;
        }

        private void Symbol_NewDayBar(TradingPlatform.BusinessLayer.Symbol symbol, TradingPlatform.BusinessLayer.DayBar dayBar)
        {
        }

        private void Symbol_NewQuote(TradingPlatform.BusinessLayer.Symbol symbol, TradingPlatform.BusinessLayer.Quote quote)
        {
        }

        private void Symbol_NewLast(TradingPlatform.BusinessLayer.Symbol symbol, TradingPlatform.BusinessLayer.Last last)
        {
        }

        /// <summary>
        /// Detaches the handlers and drops the symbol, so a second call finds Symbol null and does
        /// nothing.
        /// </summary>
        public void Dispose()
        {

            if (Symbol != null)
            {
                this.Symbol.NewLast -= Symbol_NewLast;
                this.Symbol.NewQuote -= Symbol_NewQuote;
                this.Symbol.NewDayBar -= Symbol_NewDayBar;
                Symbol = null;
            }
        }

        public Symbol Symbol { get; private set; }
        public double IV { get; set; }
    }
}
