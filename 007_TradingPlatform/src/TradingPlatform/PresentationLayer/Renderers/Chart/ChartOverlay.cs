using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using System.Threading;
using System.Threading.Tasks;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// Overlay is the additional price chart that is displayed on the top of the main chart.
    /// </summary>
    public class ChartOverlay : IDisposable, ICustomizable
    {
        #region Properties
        /// <summary>
        /// The color scheme being used by the overlay.
        /// </summary>
        public OverlayColorScheme ColorScheme
        {
            get => _colorScheme;
            private set
            {
                _colorScheme = value;
                // Each assignment replaces every brush and pen, so a scheme change always
                // recolours up, down, wick, line and doji drawing together.
                this.MainPriceRenderer.BarsUpColorBrush = new SolidBrush(value.BuyColor);
                this.MainPriceRenderer.BarsDownColorBrush = new SolidBrush(value.SellColor);
                this.MainPriceRenderer.barsUpBorderColorPen = new Pen(value.BuyColor);
                this.MainPriceRenderer.barsDownBorderColorPen = new Pen(value.SellColor);
                this.MainPriceRenderer.wickUpBorderColorPen = new Pen(value.BuyColor);
                this.MainPriceRenderer.wickDownBorderColorPen = new Pen(value.SellColor);
                // Setting BarsLineColorPen also rebuilds the marker and plate brushes in the
                // overlay renderer, so they follow LineColor.
                this.MainPriceRenderer.BarsLineColorPen = new Pen(value.LineColor);
                this.MainPriceRenderer.SolidPriceBrushColor = value.LineColor;
                this.MainPriceRenderer.barsHiLowColorPen = new Pen(value.DojiColor);
            }
        }

        OverlayColorScheme _colorScheme;

        /// <summary>
        /// Gets the window of the overlay.
        /// </summary>
        public ChartOverlayWindow Window { get; }

        /// <summary>
        /// Gets the main price renderer of the overlay. 
        /// </summary>
        /// <remarks>
        /// It draws the series data, plate, marker, bars and etc on the corresponding window of the chart.
        /// </remarks>
        public ChartOverlayMainPriceRenderer MainPriceRenderer { get; }
        /// <summary>
        /// Gets the renderer to draw the price scale of the overlay.
        /// </summary>
        public ChartPriceScaleRenderer PriceScaleRenderer { get; }

        /// <summary>
        /// Gets the overlay settings.
        /// </summary>
        public ChartCashItemSeriesSettings CashItemSeriesSettings { get; }

        /// <summary>
        /// Gets the chart.
        /// </summary>
        public Chart Chart
        {
            get => _chart;
            private set => _chart = value;
        }
        private Chart _chart;

        /// <summary>
        /// The history types that can be used by the overlay.
        /// </summary>
        public IEnumerable<ChartHistoryType> CustomHistoryTypes;

        /// <summary>
        /// Allows the configuration of the Scale Type.
        /// </summary>
        public bool AllowScaleTypeConfiguration { get; set; } = true;

        /// <summary>
        /// Allows the configuration of <see cref="ShowMarker"/> value.
        /// </summary>
        public bool AllowShowMarkerConfiguration { get; set; } = true;

        /// <summary>
        /// Gets or sets the scale is separated or shared with chart.
        /// </summary>
        /// <remarks>
        /// Enables in the default configuration of all overlays.
        /// </remarks>
        public bool SeparateScale
        {
            get => separateScale;
            set
            {
                // Re-assigning the same value returns early, so it never triggers an extra
                // auto-fit.
                if (value == separateScale)
                {
                    return;
                }
                this.separateScale = value;
                if (this.separateScale)
                {
                    // Switching to a separate scale refits the overlay window's vertical range to
                    // its own data.
                    this.Window.AutoFit(false);
                }
            }
        }
        private bool separateScale = true;

        /// <summary>
        /// Gets or sets the symbol whose historical data is displayed on the overlay.
        /// </summary>
        public Symbol Symbol
        {
            get => _symbol;
            set
            {
                _symbol = value;
                // Zeroing both bounds marks the range as unset; ReloadCore auto-fits when it finds
                // both at zero, so the next load rescales to the new symbol.
                this.Window.FmaxFloatY = this.Window.FminFloatY = 0;
            }
        }
        private Symbol _symbol;

        /// <summary>
        /// Gets the value indicating whether the marker of the overlay is shown or not.
        /// </summary>
        public bool ShowMarker { get; private set; } = true;

        /// <summary>
        /// Gets or sets the value indicating whether the overlay is selected or not.
        /// </summary>
        public bool Selected
        {
            get => _selected;
            set => _selected = value;
        }
        private bool _selected;
        /// <summary>
        /// Gets the state of the related <see cref="Symbol"/> that overlay currently loads.
        /// </summary>
        public bool IsValid
        {
            get
            {
                // Read once into a local so a concurrent Dispose that nulls Symbol cannot cause a
                // null dereference between the check and the State read.
                var symbol = this.Symbol;
                if (symbol == null)
                {
                    return false;
                }
                return symbol.State == BusinessObjectState.Fine;
            }
        }
        /// <summary>
        /// Gets or sets a value indicating whether the overlay is allowed to be drawn.
        /// </summary>
        public bool Allowed
        {
            get => _allowed;
            set => _allowed = value;
        }
        private bool _allowed;
        /// <summary>
        /// Gets the history type of the historical data being loaded.
        /// </summary>
        public ChartHistoryType HistoryType
        {
            get => _historyType;
            internal set => _historyType = value;
        }

        ChartHistoryType _historyType;

        /// <summary>
        /// Gets a <see cref="System.Drawing.Brush"/> for drawing the marker of the overlay. 
        /// </summary>
        public SolidBrush MarkerBrush => MainPriceRenderer.MarkerBrush;

        /// <summary>
        /// Gets a <see cref="System.Drawing.Brush"/> for drawing the last bar price label of the overlay. 
        /// </summary>
        public SolidBrush PlateValueBrush => MainPriceRenderer.PlateValueBrush;

        /// <inheritdoc />
        public IList<SettingItem> Settings
        {
            get
            {
                var list = new List<SettingItem>
                {
                    new SettingItemSymbol(nameof(Symbol), Symbol)
                    {
                        Text = loc._(nameof(Symbol)) + ":"
                    }
                };

                // One separator group is shared by the scale selector and every renderer setting,
                // so they display together in one group.
                var innerGroup = new SettingItemSeparatorGroup(string.Empty, 10);
                var primarySelect = new SelectItem("OverlayType_Primary", (int)ScaleMode.Shared)
                {
                    Text = loc._("OverlayType_Primary") + ":"
                };
                var secondarySelect = new SelectItem("OverlayType_Secondary", (int)ScaleMode.Separate)
                {
                    Text = loc._("OverlayType_Secondary") + ":"
                };

                // The selector carries the scale mode as an int (Shared 0, Separate 1); the setter
                // maps it back and also accepts a plain bool.
                list.Add(new SettingItemSelectorLocalized(nameof(SeparateScale), SeparateScale ? secondarySelect : primarySelect, new List<SelectItem>
                {
                    primarySelect,
                    secondarySelect
                })
                {
                    Text = loc._(nameof(SeparateScale)) + ":",
                    SeparatorGroup = innerGroup,
                    Enabled = AllowScaleTypeConfiguration
                });

                if (AllowShowMarkerConfiguration)
                {
                    list.Add(new SettingItemBoolean(nameof(ShowMarker), this.ShowMarker)
                    {
                        Text = loc._(nameof(ShowMarker)) + ":",
                        SeparatorGroup = new SettingItemSeparatorGroup(string.Empty, 50)
                    });
                }

                // Visible is always emitted, even without a renderer, so the setter can read it
                // back with GetValueOrDefault.
                list.Add(new SettingItemBoolean(nameof(MainPriceRenderer.Visible), MainPriceRenderer?.Visible ?? false)
                {
                    VisibilityMode = VisibilityMode.CustomOnly
                });

                if (MainPriceRenderer != null)
                {
                    var rendererSettings = MainPriceRenderer.Settings;
                    foreach (var setting in rendererSettings.ExpandGroups())
                    {
                        setting.SeparatorGroup = innerGroup;
                    }
                    list.AddRange(rendererSettings);
                }

                return list;
            }
            set
            {
                // Only a symbol or history type change needs new data; scale, marker and renderer
                // settings apply without a reload.
                bool reload = false;
                var dictionary = new SettingsHolder(value);
                if (dictionary.TryGetValue(nameof(Symbol), out SettingItem setting))
                {
                    this.Symbol = (Symbol)setting.Value;
                    reload = true;
                }
                if (dictionary.TryGetValue(nameof(HistoryType), out setting))
                {
                    ChartHistoryType historyType;
                    if (setting.Type == SettingItemType.Enum)
                    {
                        // An Enum-typed item stores the value as text and is parsed by name;
                        // otherwise it is a SelectItem holding the int value.
                        historyType = (ChartHistoryType)Enum.Parse(typeof(ChartHistoryType), setting.Value.ToString());
                    }
                    else
                    {
                        historyType = (ChartHistoryType)((SelectItem)setting.Value).Value;
                    }

                    HistoryType = historyType;
                    reload = true;
                }
                if (dictionary.TryGetValue(nameof(SeparateScale), out setting))
                {
                    if (setting.Type == SettingItemType.Bool)
                    {
                        this.SeparateScale = (bool)setting.Value;
                    }
                    else
                    {
                        this.SeparateScale = (ScaleMode)((SelectItem)setting.Value).Value == ScaleMode.Separate;
                    }
                }
                if (dictionary.TryGetValue(nameof(ShowMarker), out setting))
                {
                    this.ShowMarker = (bool)setting.Value;
                }

                if (this.MainPriceRenderer != null)
                {
                    this.MainPriceRenderer.Visible = value.GetValueOrDefault(this.MainPriceRenderer.Visible, nameof(this.MainPriceRenderer.Visible));
                    this.MainPriceRenderer.Settings = value;
                }
                if (reload)
                {
                    // Not forced, and not cancellable from outside; a later Reload still cancels
                    // it through reloadCts.
                    this.Reload(false, CancellationToken.None);
                }
            }
        }
        #endregion
        public ChartOverlay(Chart chart, ChartHistoryType historyType)
        {
            this.Chart = chart;
            this.MainPriceRenderer = new ChartOverlayMainPriceRenderer(this) { ChartDrawingType = ChartDrawingType.Line, ResetColorsOnThemeChanged = false };
            this.PriceScaleRenderer = new ChartOverlayPriceScaleRenderer(chart, this, ChartPriceScaleRendererWindowType.Overlay) { Alignment = ChartPriceScaleRendererAlignment.Left };
            this.Window = new ChartOverlayWindow(null, this.PriceScaleRenderer) { Overlay = this };
            this.Window.OnValidateCalcScales += this.CalcScales;
            this.Window.PointsConverter = new CashItemPointsCoverter(this.Window, this.Chart.mainPriceRenderer.Series as ChartCashItemSeries);
            this.Window.Renderers.Add(this.MainPriceRenderer);
            this.Window.PaddingRenderers.Add(this.Chart.VolumeAnalysisRenderersSet.TimeStatisticRenderer);
            this.PriceScaleRenderer.Window = this.Window;
            this.CashItemSeriesSettings = new ChartCashItemSeriesSettings(chart.Model);
            this.HistoryType = historyType;
            this.ColorScheme = OverlayColors.OverlayColorSchemes.GetNextColorScheme(this.Chart);
            this.syncRoot = new object();
        }

        /// <summary>
        /// Refreshes the overlay symbol from the core by its info.
        /// </summary>
        public void Populate()
        {
            // Looks the symbol up again by its info; the Symbol setter also resets the vertical
            // range. Throws if Symbol is null.
            Symbol = Core.Instance.GetSymbol(Symbol.CreateInfo());
        }

        /// <summary>
        /// Reloads the data history requested by the overlay connection.
        /// </summary>
        /// <param name="forceReload">Requests an historical data update from the data feed even if the <see cref="HistoryType"/> does not change.</param>
        /// <param name="externalCancellation">The token that cancels the reload.</param>
        public void Reload(bool forceReload, CancellationToken externalCancellation)
        {
            // Without a symbol in Fine state there is nothing to request, and any reload already
            // running is left alone.
            if (!IsValid)
            {
                return;
            }

            CancellationTokenSource cts;
            lock (syncRoot)
            {
                // Cancelling the previous source under the lock means only the newest reload can
                // publish its series; overlapping calls cannot both end up current.
                this.reloadCts?.Cancel();
                this.reloadCts = new CancellationTokenSource();
                cts = CancellationTokenSource.CreateLinkedTokenSource(this.reloadCts.Token, externalCancellation);
            }

            // The linked token is created under the lock, so it always follows the source made by
            // this call.
            var token = cts.Token;

            // Passing the token to Task.Run skips the start if it is already cancelled. The
            // continuation disposes the linked source, but is itself skipped if
            // externalCancellation fires.
            Task.Run(() => ReloadCore(forceReload, token), token)
                .ContinueWith(_ => cts.Dispose(), externalCancellation);
        }
        private void ReloadCore(bool forceReload, CancellationToken cancellationToken)
        {
            try
            {
                if (cancellationToken.IsCancellationRequested)
                {
                    return;
                }

                var parameters = Chart.PrepareHistoryRequestForOverlay(this, forceReload, cancellationToken);
                var cashItem = new CashItem();
                cashItem.Reload(parameters);

                // Checked again after the blocking history load, so a superseded reload never
                // replaces the displayed series.
                if (cancellationToken.IsCancellationRequested)
                {
                    return;
                }

                var series = new ChartOverlaySeries(this.Chart, cashItem, CashItemSeriesSettings);

                // The old series is disposed before the swap, which also unsubscribes it from the
                // main series' IndexesRecalculated event.
                MainPriceRenderer.Series?.Dispose();
                MainPriceRenderer.Series = series;

                // Both bounds at zero mean no range has been set yet, either at first load or
                // after a symbol change.
                if (this.Window.FminFloatY == 0 && this.Window.FmaxFloatY == 0)
                {
                    this.Window.AutoFit(false);
                }

                MainPriceRenderer.InvalidState = false;

                var styles = this.Chart.Model.GetAllowedStyles();
                // When the chart model limits styles and the current one is not allowed, fall back
                // to the first allowed style.
                if (styles != null && styles.Count > 0 && !styles.Contains(MainPriceRenderer.ChartDrawingType))
                {
                    MainPriceRenderer.ChartDrawingType = styles.First();
                }
            }
            catch (Exception ex)
            {
                // Runs on a pool thread, so exceptions are logged here rather than lost in an
                // unobserved task.
                Core.Instance.Loggers.Log(ex);
            }
        }

        /// <summary>
        /// Caches the screen data.
        /// </summary>
        /// <param name="fromIndex">From index.</param>
        /// <param name="toIndex">To index.</param>
        public virtual void CacheScreenData(int fromIndex, int toIndex)
        {
            // No work until a reload has supplied a cash item series.
            if (MainPriceRenderer?.Series is not ChartCashItemSeries series)
            {
                return;
            }

            series.CacheScreenData(fromIndex, toIndex, Symbol);
        }
        private void CalcScales()
        {
            // For Point and Figure, once data exists the scale is locked to Manual so box
            // proportions are kept rather than auto-fitted.
            if (Window.ScaleBehavior != ChartWindowScaleBehavior.Manual && Window.YScale != 0
                && Chart.Model.Aggregation is HistoryAggregationPointsAndFigures)
            {
                if (MainPriceRenderer?.Series?.Count > 0)
                {
                    Window.ScaleBehavior = ChartWindowScaleBehavior.Manual;
                }
            }

            if (!(Chart.Model.Aggregation is HistoryAggregationPointsAndFigures historyAggregation)
                || Symbol == null)
            {
                return;
            }

            // One box must have the same height in pixels as one column width. Example: XScale 10
            // px, BoxSize 5, TickSize 0.01 gives yScale 10 / 0.05 = 200 px per price unit.
            var yScale = Window.XScale / (historyAggregation.BoxSize * Symbol.TickSize);
            if (CashItemSeriesSettings != null)
            {
                switch (CashItemSeriesSettings.DataType)
                {
                    case ChartCashItemSeriesDataType.Relative:
                        // In relative mode the axis is not in raw price, so the scale is converted
                        // through the relative data converter; log mode keeps it unchanged.
                        yScale = CashItemSeriesSettings.relativeDataConverter.Revert(yScale);
                        break;
                    case ChartCashItemSeriesDataType.Log:
                        break;
                }
            }
            if (Window.YScale == yScale)
            {
                return;
            }

            // Keeps the range centred. Example: max 110, min 100, height 400, yScale 200 gives
            // minValue 108, bias -4, new range 104 to 106.
            var minValue = Window.FmaxFloatY - Window.ClientRectangle.Height / yScale;
            var bias = (Window.FminFloatY - minValue) / 2;
            Window.FminFloatY = minValue + bias;
            Window.FmaxFloatY += bias;
            // Recomputed from the adjusted bounds rather than assigned yScale directly, so it
            // matches the actual range.
            Window.YScale = Window.ClientRectangle.Height / (Window.FmaxFloatY - Window.FminFloatY);
        }

        /// <summary>
        /// Release the all resources occupied by this overlay.
        /// </summary>
        public void Dispose()
        {
            // Disposing the window also clears its back reference to this overlay.
            this.Window?.Dispose();
            this.Chart = null;
            // With Symbol null, IsValid is false, so later Reload calls and scale drawing stop.
            Symbol = null;
        }

        /// <summary>
        /// Get the preferred price scale width in pixels for the specific window.
        /// </summary>
        /// <param name="gr">The graphics used to measure the scale.</param>
        /// <returns>The preferred width, or 0 when there is no series.</returns>
        public int GetPreferredPriceScaleWidth(Graphics gr)
        {
            if (MainPriceRenderer.Series is not ChartCashItemSeries series)
            {
                return 0;
            }

            // Measured with the overlay series' own settings and symbol, not those of the main
            // chart.
            return Window?.LeftPriceScaleRenderer?.GetPreferredWidth(series.settings, gr, Symbol)
                ?? 0;
        }

        public void SynchronizeWith(ChartOverlay overlay)
        {
            // Copies only the data type and scale behaviour; symbol, colours and history type are
            // left as they are.
            CashItemSeriesSettings.DataType = overlay.CashItemSeriesSettings.DataType;
            Window.ScaleBehavior = overlay.Window.ScaleBehavior;
        }

        #region Shadow fields
        private readonly object syncRoot;
        private CancellationTokenSource reloadCts;
        #endregion Shadow fields

        /// <summary>
        /// Values match the SelectItem ints used in Settings; renumbering them breaks existing
        /// saved settings.
        /// </summary>
        private enum ScaleMode { Shared = 0, Separate = 1 }
    }
}
