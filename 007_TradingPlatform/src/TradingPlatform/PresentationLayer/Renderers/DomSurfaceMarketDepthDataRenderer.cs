/*
 * Draws a market-depth panel beside a chart. The panel is a vertical strip of up to four columns
 * showing, for each price level, size, cumulative size and imbalance as bid and ask bars, with
 * filled cumulative outlines behind them and a bottom band of bid and ask totals. A
 * MarketDepthDataProvider built in the constructor supplies the levels, and TickAsync keeps its
 * level count and tick size in step with the settings and the chart model. Draw scans the visible
 * levels for maxima, lays out the columns in proportion to their width weights, then scales every
 * bar against those maxima. The mouse handlers share _resizingState: mouse-down starts a drag of
 * either the left separator or a column border, mouse-move applies it, and mouse-up clears it.
 */
#nullable enable

namespace TradingPlatform.PresentationLayer.Renderers
{
	using System;
	using System.Collections.Generic;
	using System.Drawing;
    using System.Drawing.Drawing2D;
    using System.IO;
    using System.Linq;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Chart;
    using TradingPlatform.BusinessLayer.Native;
    using TradingPlatform.PresentationLayer.Plugins;

    namespace Chart.DomSurface
    {
        /// <summary>
        /// Exposes the provider's symbol through ICurrentSymbol, so setting CurrentSymbol here
        /// switches the depth data that Draw reads on the next frame.
        /// </summary>
        public class DomSurfaceMarketDepthDataRenderer : ChartBaseRenderer, ICurrentSymbol
        {
            /// <summary>
            /// Drag state for the mouse handlers. None means idle, DomMethod means the left
            /// separator strip is being dragged to change PreferredWidth, and ColumnResize means a
            /// column border is being dragged against the next visible column.
            /// </summary>
            private enum ResizingMode
            {
                None,
                DomMethod,
                ColumnResize
            }

            /// <summary>
            /// Stored as an int inside SelectItem values and cast back in the settings setters.
            /// AlignLeft anchors bars and text at the left inset of a column, and AlignRight
            /// anchors them at the right inset.
            /// </summary>
            private enum ContentAlignmentType
            {
                AlignLeft,
                AlignRight
            }

            /// <summary>
            /// Height of the title row. Level drawing is clipped to the area below it, and the
            /// column background fill in Draw skips the same 18 pixels as a literal.
            /// </summary>
            private const int HeaderHeight = 18;

            /// <summary>
            /// Supplies the market-depth alerts and DomLevelsCount. The quote handler and TickAsync
            /// both check it for null before use.
            /// </summary>
            public DomSurfaceSettings OrderFlowRendererSettings { get; set; } = null!;

            /// <summary>
            /// Width the panel asks for in pixels. It starts at 200, changes while the left strip
            /// is dragged (never below 50), and is saved and restored through WIDTH_KEY; Draw
            /// itself uses Rectangle.
            /// </summary>
            public int PreferredWidth
            {
                get;
                private set;
            } = 200;

            /// <summary>
            /// Reads and writes pass straight through to the provider, with no copy kept here.
            /// </summary>
            public Symbol? CurrentSymbol
            {
                get => this._marketDepthDataProvider.CurrentSymbol;
                set => this._marketDepthDataProvider.CurrentSymbol = value;
            }

            /// <summary>
            /// Screen area assigned by the owner. Every layout value in Draw, including column
            /// positions, the separator strip and the totals band, is derived from it again on each
            /// frame.
            /// </summary>
            public Rectangle Rectangle
            {
                get;
                set;
            }

            /// <summary>
            /// Written by ProcessMouseDown, reset by ProcessMouseUp, and read by Draw (to highlight
            /// the separator), ProcessMouseMove and GetCursor.
            /// </summary>
            private ResizingMode _resizingState = ResizingMode.None;
            /// <summary>
            /// Created in the public constructor and used for all level data, totals and alerts.
            /// The null checks in TickAsync and Dispose guard it.
            /// </summary>
            private readonly MarketDepthDataProvider _marketDepthDataProvider;

            private readonly ColumnSettings _settingHistoDir;
            private readonly ColumnSettings _settingPOC;
            private readonly ColumnSettings _settingCumulativeDelta;
            /// <summary>
            /// The DOM_METHOD column. Its subclass adds the cumulative outline colours and its own
            /// alignment, which Draw uses before the per-level bars.
            /// </summary>
            private readonly DomMethodColumnSettings _settingVolume;

            /// <summary>
            /// The order here sets both the left-to-right layout in Draw and the neighbour that
            /// ShouldBeResized picks: volume, POC, cumulative, histogram.
            /// </summary>
            private readonly List<ColumnSettings> _columns;

            private readonly DomSurfaceChart _chart;

            /// <summary>
            /// Panel background and separator colours. ThemeChanged refreshes them, and Draw reads
            /// their Brush or Pen.
            /// </summary>
            private readonly ColorResource _secondaryBack;
            private readonly ColorResource _primaryBack;
            private readonly ColorResource _accent;
            private readonly ColorResource _primaryText;
            /// <summary>
            /// Buy and sell colours of the totals text. ThemeChanged sets them from the theme, and
            /// the Settings setter may override them.
            /// </summary>
            private readonly ColorResource _dayVolume;
            private readonly ColorResource _dayVolumeSell;
            /// <summary>
            /// Nine-pixel font for titles and per-level text. Its pixel Height is compared with the
            /// tick height to decide whether per-level text fits.
            /// </summary>
            private readonly Font _textHeight;
            /// <summary>
            /// Font for the bid and ask totals. It is not readonly because the Settings setter can
            /// replace it.
            /// </summary>
            private Font _textTotalHeight;
            private readonly StringFormat _stringFormatCenterWithTrimming;
            private readonly StringFormat _stringFormatLeftCenter;
            private readonly StringFormat _stringFormatMiddleCenter;
            private readonly StringFormat _stringFormatRightCenter;

            private Rectangle _textRectangleCommands;
            /// <summary>
            /// Five-pixel strip straddling the panel's left edge, from X-2 to X+3. It is both the
            /// visible separator and the hit area for width dragging, and is refreshed on every
            /// Draw.
            /// </summary>
            private Rectangle _leftRectangle;
            /// <summary>
            /// Bottom band holding the totals, recomputed on every Draw from the totals font
            /// height.
            /// </summary>
            private Rectangle _dayVolumeRectangle;

            /// <summary>
            /// Switched by the context menu and the Settings setter. When false, Draw skips the
            /// totals band.
            /// </summary>
            private bool _showDayVolume;

            /// <summary>
            /// Mouse position and PreferredWidth at the start of a width drag. ProcessMouseMove
            /// measures the offset from them.
            /// </summary>
            private Point _resizingStartPoint;
            private int _resizingStartWidth;

            /// <summary>
            /// Non-null only during a column drag. Draw highlights its right border, and
            /// ProcessMouseMove resizes it against its next visible neighbour.
            /// </summary>
            private ColumnSettings? _resizingStartColumn;

            /// <summary>
            /// Shared setup of drawing resources, chained by the public constructor before the
            /// provider and columns exist.
            /// </summary>
            private DomSurfaceMarketDepthDataRenderer()
            {
                this._resizingState = ResizingMode.None;

                //Init resource objects for rendering
                this._secondaryBack = new ColorResource();
                this._primaryBack = new ColorResource();
                this._accent = new ColorResource();
                this._primaryText = new ColorResource();
                this._dayVolume = new ColorResource();
                this._dayVolumeSell = new ColorResource();

                // GraphicsUnit.Pixel makes Font.Height a pixel value, which is why Draw can
                // compare it directly with the tick height in pixels.
                this._textHeight = new Font(
                    UiConstants.FONT_SEGOE_UI_REGULAR,
                    9f,
                    FontStyle.Regular,
                    GraphicsUnit.Pixel);

                this._textTotalHeight = new Font(
                    UiConstants.FONT_SEGOE_UI_REGULAR,
                    14f,
                    FontStyle.Regular,
                    GraphicsUnit.Pixel);

                this._stringFormatLeftCenter = new StringFormat
                {
                    Alignment = StringAlignment.Near,
                    LineAlignment = StringAlignment.Center,
                    FormatFlags = StringFormatFlags.NoWrap,
                };

                this._stringFormatMiddleCenter = new StringFormat
                {
                    Alignment = StringAlignment.Center,
                    LineAlignment = StringAlignment.Center,
                    FormatFlags = StringFormatFlags.NoWrap,
                };

                this._stringFormatRightCenter = new StringFormat
                {
                    Alignment = StringAlignment.Far,
                    LineAlignment = StringAlignment.Center,
                    FormatFlags = StringFormatFlags.NoWrap,
                };

                // The totals band is shown by default until a setting or the menu turns it off.
                this._showDayVolume = true;
            }

            /// <summary>
            /// Builds the provider and the four columns, then applies the theme. The provider is
            /// populated with 10 levels at first, and TickAsync later repopulates it when
            /// DomLevelsCount differs.
            /// </summary>
            public DomSurfaceMarketDepthDataRenderer(DomSurfaceChart chart)
                : this()
            {
                this._chart = chart;

                this._marketDepthDataProvider = new MarketDepthDataProvider();
                this._marketDepthDataProvider.Initialize();
                this._marketDepthDataProvider.IsActive = true;
                this._marketDepthDataProvider.AggregateByPrice = true;
                this._marketDepthDataProvider.Populate(10);
                // The external-source callback lets the provider read ask and bid levels from the
                // chart's historical data. The quote callback drives the sound alerts.
                this._marketDepthDataProvider.OnExternalSource += this.MarketDepthDataProvider_OnExternalSource;
                this._marketDepthDataProvider.OnNewLevel2Quote += this.MarketDepthDataProvider_OnNewLevel2Quote;

                this._stringFormatCenterWithTrimming = new StringFormat
                {
                    Alignment = StringAlignment.Center,
                    LineAlignment = StringAlignment.Center,
                    FormatFlags = StringFormatFlags.NoWrap,
                    Trimming = StringTrimming.EllipsisCharacter
                };

                // Volume and histogram columns start visible and POC and cumulative start hidden.
                // All four start with an equal width weight of 80, so the visible pair splits the
                // panel evenly.
                this._settingVolume = new DomMethodColumnSettings()
                {
                    Key = UiConstants.DOM_METHOD,
                    Width = 80,
                    Visible = true
                };

                this._settingHistoDir = new ColumnSettings()
                {
                    Key = UiConstants.HISTO_DIR,
                    Width = 80,
                    Visible = true
                };

                this._settingPOC = new ColumnSettings()
                {
                    Key = UiConstants.POC,
                    Width = 80,
                    Visible = false
                };

                this._settingCumulativeDelta = new ColumnSettings()
                {
                    Key = UiConstants.CUMULATIVE,
                    Width = 80,
                    Visible = false
                };

                this._columns = new List<ColumnSettings>()
                {
                    this._settingVolume,
                    this._settingPOC,
                    this._settingCumulativeDelta,
                    this._settingHistoDir
                };

                // Creates every column's brushes and colour resources. Without this call the
                // properties initialised to null! would still be null when Draw or the settings
                // getters first run.
                this.ThemeChanged(true);
            }

            /// <summary>
            /// Returns asks first and bids second. When the chart, its series, its cash item or its
            /// historical data is missing, or the data is not DomSurfaceHistoricalData, it returns
            /// two empty arrays.
            /// </summary>
            private (Level2Item[], Level2Item[]) MarketDepthDataProvider_OnExternalSource()
            {
                var domSurfaceHistoricalData = _chart?.MainCashItemSeries?.CashItem?.historicalData as DomSurfaceHistoricalData;

                if (domSurfaceHistoricalData == null) 
                    return (Array.Empty<Level2Item>(), Array.Empty<Level2Item>());

                return (domSurfaceHistoricalData.Asks, domSurfaceHistoricalData.Bids);
            }

            /// <summary>
            /// Plays at most one sound per quote. Among the alerts whose CanInvoke accepts the
            /// quote's size and time, it takes the one with the smallest MaxFilterValue. For
            /// example, matching alerts with limits 100 and 500 pick the 100 one.
            /// </summary>
            private void MarketDepthDataProvider_OnNewLevel2Quote(Level2Quote level2Quote)
            {
                if (OrderFlowRendererSettings == null || level2Quote == null)
                    return;

                // The query is deferred, so Any and First below each run the filter and sort again
                // over the alert list.
                var alerts = OrderFlowRendererSettings.MarketDepthAlerts.Where(a => a.CanInvoke(level2Quote.Size, level2Quote.Time));
                
                alerts = alerts.OrderBy(a => a.MaxFilterValue);

                if (!alerts.Any()) 
                    return;

                var alert = alerts.First();

                // Only the first matching alert is considered. If it has no sound path, nothing
                // plays, even when a later match has one.
                if (string.IsNullOrEmpty(alert.SoundPath))
                    return;

                Application.Instance.SendCommand(new ApplicationCommandPlaySound()
                {
                    SoundPath = Path.IsPathRooted(alert.SoundPath)
                        ? alert.SoundPath
                        : Path.Combine(FilesHelper.SoundsFolder, alert.SoundPath),
                });
            }

            /// <summary>
            /// Resets each column to theme defaults, which also clears any custom column
            /// background, and reloads the panel colours. This overwrites totals colours restored
            /// earlier by the Settings setter.
            /// </summary>
            public override void ThemeChanged(bool applyToTable)
            {
                base.ThemeChanged(applyToTable);

                this._settingVolume.OnThemeChanged();
                this._settingHistoDir.OnThemeChanged();
                this._settingPOC.OnThemeChanged();
                this._settingCumulativeDelta.OnThemeChanged();

                this._accent.Color = Application.Instance.Themes.SelectedTheme.AccentColor;
                this._secondaryBack.Color = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;
                this._primaryBack.Color = Application.Instance.Themes.SelectedTheme.PrimaryBackColor;
                this._primaryText.Color = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
                this._dayVolume.Color = Application.Instance.Themes.SelectedTheme.BuyColor;
                this._dayVolumeSell.Color = Application.Instance.Themes.SelectedTheme.SellColor;
            }

            /// <summary>
            /// One frame of the panel: maxima over the visible levels, column layout, separators
            /// and titles, cumulative outlines, per-level bars and text, then the totals band. Any
            /// exception is logged, and the clip is always restored.
            /// </summary>
            public override void Draw(Graphics gr, ChartWindow window, ChartWindowsContainerBase windowsContainer, object? advParams = null)
            {
                if (!this.Visible)
                {
                    return;
                }

                // Saved because the body narrows the clip to the area under the titles. The
                // finally block puts it back for the renderers drawn afterwards.
                var clipBounds = gr.ClipBounds;

                try
                {
                    // Nothing is drawn unless the caller passes ChartRendererDrawingAdvancedParams
                    // with a non-null EvnorixChart. Returning here still runs the finally block.
                    if (advParams is not ChartRendererDrawingAdvancedParams chartRendererDrawingAdvancedParams ||
                        chartRendererDrawingAdvancedParams.EvnorixChart == null)
                        return;

                    // Only levels inside the window's visible price range count, so bars scale to
                    // what is on screen. For example, visible sizes 5, 20 and 10 give maxSize 20,
                    // and the level of 10 gets a half-width bar.
                    var maxSize = double.MinValue;
                    var maxCumulative = double.MinValue;
                    var maxImbalance = double.MinValue;

                    foreach (var dataContainer in _marketDepthDataProvider.DataContainers)
                    {
                        if (dataContainer.Price < window.FminFloatY || dataContainer.Price > window.FmaxFloatY)
                        {
                            continue;
                        }

                        maxSize = Math.Max(dataContainer.Size, maxSize);
                        maxCumulative = Math.Max(dataContainer.Cumulative, maxCumulative);
                        maxImbalance = Math.Max(dataContainer.Imbalance, maxImbalance);
                    }

                    //Мы манипулируем с этим прямоугольником для рисуовани сепаратора между DOM и историей
                    this._leftRectangle.X = this.Rectangle.X - 2;
                    this._leftRectangle.Y = this.Rectangle.Y;
                    this._leftRectangle.Width = 5;
                    this._leftRectangle.Height = this.Rectangle.Height;

                    //Рисуем сепаратор между DOM и историей
                    gr.FillRectangle(this._secondaryBack.Brush, this.Rectangle);
                    // The separator strip turns to the accent colour while a width drag is in
                    // progress.
                    gr.FillRectangle(this._resizingState == ResizingMode.DomMethod ? this._accent.Brush : this._primaryBack.Brush,
                        this._leftRectangle);

                    var totalWidth = this.Rectangle.Width;
                    // Sum of the width weights of the visible columns only. It is the denominator
                    // for the proportional layout below.
                    var currentWidth = this._columns.Sum(_ => _.Visible ? _.Width : 0);

                    // Each column's pixel width is its weight's share of the panel width, and
                    // hidden columns get 0. For example, visible weights 80 and 80 in a 200-pixel
                    // panel give 100 pixels each. Truncation to int can leave a few pixels unused
                    // at the right.
                    this._columns.ForEach(_ => _.Rectangle = _.Rectangle with
                    {
                        Width = (int) ((_.Visible ? _.Width : 0) * 1d / currentWidth * totalWidth)
                    });

                    // Columns start at the separator strip's right edge (Left+3), so the strip
                    // never overlaps the first column.
                    var horizontalPosition = this.Rectangle.Left + 3;

                    // Places the visible columns side by side, each starting where the previous
                    // one ends. A non-empty custom colour fills a column's body below the title
                    // row.
                    foreach (var column in this._columns.Where(_ => _.Visible))
                    {
                        column.Rectangle = column.Rectangle with { X = horizontalPosition };
                        horizontalPosition = column.Rectangle.X + column.Rectangle.Width;

                        column.Rectangle = column.Rectangle with { Height = this.Rectangle.Height };

                        if (!column.CustomBackColor.IsEmpty)
                        {
                            gr.FillRectangle(
                                column.CustomColumnBackBrush,
                                column.Rectangle.X,
                                column.Rectangle.Y + 18,
                                column.Rectangle.Width,
                                column.Rectangle.Height - 18);
                        }
                    }

                    // Pixel height of one price tick: the screen distance between the prices of
                    // one tick and two ticks. For example, if those map to y=300 and y=288, the
                    // height is 12. It is clamped to at least 1 below.
                    var realTickHeight = (int) Math.Round(window.PointsConverter.GetScreenY(this._chart.Model.CurrentSymbolTickSize) - window.PointsConverter.GetScreenY(this._chart.Model.CurrentSymbolTickSize * 2));
                    realTickHeight = Math.Max(1, realTickHeight);

                    // Per-level numbers are drawn only when a tick is at least as tall as the
                    // nine-pixel font's line height.
                    var enableTextByEnoughHeight = realTickHeight >= this._textHeight.Height;

                    // Vertical divider at each visible column's left edge, spanning the panel's
                    // full height.
                    foreach (var column in this._columns.Where(_ => _.Visible))
                    {
                        gr.DrawLine(this._primaryBack.Pen, column.Rectangle.X, this.Rectangle.Top, column.Rectangle.X, this.Rectangle.Bottom);
                    }

                    // Accent line on the border being dragged, matching the handle tested in
                    // ProcessMouseDown.
                    if (this._resizingStartColumn != null)
                    {
                        gr.DrawLine(this._accent.Pen, this._resizingStartColumn.Rectangle.Right, this.Rectangle.Top, this._resizingStartColumn.Rectangle.Right, this.Rectangle.Bottom);
                    }

                    // Horizontal rule under the titles, starting just right of the separator
                    // strip.
                    gr.DrawLine(this._primaryBack.Pen, this._leftRectangle.Right + 1, this.Rectangle.Top + HeaderHeight,
                        this.Rectangle.Right, this.Rectangle.Top + HeaderHeight);

                    // Titles come from Text, which Localize fills. They are inset 5 pixels on each
                    // side and trimmed with an ellipsis when the column is narrow.
                    foreach (var column in this._columns)
                    {
                        if (!column.Visible)
                            continue;

                        gr.DrawString(
                            column.Text,
                            this._textHeight,
                            this._primaryText.Brush,
                            new Rectangle(column.Rectangle.X + 5, this.Rectangle.Y, column.Rectangle.Width - 10, HeaderHeight),
                            this._stringFormatCenterWithTrimming);
                    }

                    this._textRectangleCommands.X = this.Rectangle.X;
                    this._textRectangleCommands.Y = this.Rectangle.Y;
                    this._textRectangleCommands.Width = this.Rectangle.Width;
                    this._textRectangleCommands.Height = HeaderHeight;

                    // From here on, drawing is clipped to the area one pixel below the title row,
                    // so level bars that extend beyond the visible prices cannot paint over the
                    // titles.
                    gr.SetClip(
                        new RectangleF(this.Rectangle.X, this.Rectangle.Y + HeaderHeight + 1,
                            this.Rectangle.Width, this.Rectangle.Height - HeaderHeight - 1));

                    // -100 marks that no level has been drawn yet, which disables the overlap
                    // check for the first level.
                    var yPrevious = -100;
                    // Reused for every level and column as the text box. Y and Height are set per
                    // level, and X and Width per column.
                    var tempRectangle = new Rectangle();

                    // Cumulative outlines are drawn only with the volume column and before the
                    // per-level loop, so the volume bars paint over them.
                    if (this._settingVolume.Visible)
                    {
                        var pointsCumulative = new List<Point>();
                        var pointsCumulativeAsk = new List<Point>();

                        var halfOfRealTickHeight = (int) (realTickHeight / 2d);
                        var domLeft = this._settingVolume.Rectangle.X + 5;
                        var domRight = this._settingVolume.Rectangle.Right - 5;
                        var sizeMaximumWidth = this._settingVolume.Rectangle.Width - 10;

                        // The edge that both outlines close against: the left inset for AlignLeft,
                        // otherwise the right inset.
                        var edgeOfCumulative = (this._settingVolume.ContentCumulativeAlignment == ContentAlignmentType.AlignLeft ? domLeft : domRight);

                        foreach (var dataContainer in _marketDepthDataProvider.DataContainers)
                        {
                            if (dataContainer.Price < window.FminFloatY || dataContainer.Price > window.FmaxFloatY)
                            {
                                continue;
                            }

                            var y = (int) Math.Round(window.PointsConverter.GetScreenY(dataContainer.Price));
                            // The vertex's distance from the edge is proportional to the level's
                            // share of the largest visible cumulative value. For example,
                            // Cumulative 30 with maxCumulative 60 and a 90-pixel usable width
                            // gives 45.
                            var cumulativeWidth = (int) (dataContainer.Cumulative / maxCumulative * sizeMaximumWidth);

                            var point = new Point(domLeft + cumulativeWidth, y);

                            if (this._settingVolume.ContentCumulativeAlignment == ContentAlignmentType.AlignRight)
                            {
                                point = new Point(domRight - cumulativeWidth, y);
                            }

                            // Bid levels build one outline, and every other price type goes to the
                            // ask outline.
                            if (dataContainer.PriceType == PriceType.Bid)
                            {
                                pointsCumulative.Add(point);
                                continue;
                            }

                            pointsCumulativeAsk.Add(point);
                        }

                        // An outline needs at least two levels. The first and last vertices are
                        // copied half a tick outward, then joined to the anchor edge, which closes
                        // the shape with a flat base at each end.
                        if (pointsCumulative.Count > 1)
                        {
                            var p1 = pointsCumulative.First();
                            var p2 = pointsCumulative.Last();

                            pointsCumulative.Insert(0, p1 with { Y = p1.Y + halfOfRealTickHeight });
                            pointsCumulative.Insert(0, new Point(edgeOfCumulative, p1.Y + halfOfRealTickHeight));

                            pointsCumulative.Add(p2 with { Y = p2.Y - halfOfRealTickHeight });
                            pointsCumulative.Add(new Point(edgeOfCumulative, p2.Y - halfOfRealTickHeight));

                            gr.FillPath(this._settingVolume.BidCumulativeLevelBackResource.Brush, pointsCumulative.ToArray(), this.Rectangle);
                        }

                        // The same construction for asks, using the ask cumulative colour.
                        if (pointsCumulativeAsk.Count > 1)
                        {
                            var p1 = pointsCumulativeAsk.First();
                            var p2 = pointsCumulativeAsk.Last();

                            pointsCumulativeAsk.Insert(0, p1 with { Y = p1.Y + halfOfRealTickHeight });
                            pointsCumulativeAsk.Insert(0, new Point(edgeOfCumulative, p1.Y + halfOfRealTickHeight));

                            pointsCumulativeAsk.Add(p2 with { Y = p2.Y - halfOfRealTickHeight });
                            pointsCumulativeAsk.Add(new Point(edgeOfCumulative, p2.Y - halfOfRealTickHeight));

                            gr.FillPath(this._settingVolume.AskCumulativeLevelBackResource.Brush, pointsCumulativeAsk.ToArray(), this.Rectangle);
                        }
                    }
                    
                    foreach (var dataContainer in _marketDepthDataProvider.DataContainers)
                    {
                        // Copied per level because the overlap check below may shorten it by one
                        // pixel for this level only.
                        var tickHeight = realTickHeight;

                        if (dataContainer.Price < window.FminFloatY || dataContainer.Price > window.FmaxFloatY)
                        {
                            continue;
                        }

                        var y = (int) Math.Round(window.PointsConverter.GetScreenY(dataContainer.Price));

                        // Centres the band on the price: with y=100 and a 12-pixel tick, the band
                        // covers 94 to 106. One-pixel ticks stay at y and are drawn as lines.
                        var yFormated = tickHeight == 1 
                            ? y
                            : (int) Math.Round(y - tickHeight / 2d);
                        // When this band's bottom reaches or passes the previous level's top, the
                        // band is shortened by one pixel, never below 1, which leaves a visible
                        // gap between neighbouring bands.
                        if (yFormated + tickHeight >= yPrevious && yPrevious != -100)
                        {
                            if (tickHeight > 1)
                                tickHeight--;
                        }

                        tempRectangle.Y = yFormated;
                        tempRectangle.Height = tickHeight;

                        var isBid = dataContainer.PriceType == PriceType.Bid;

                        // POC bar width is Size over maxSize times the usable width. With
                        // AlignRight, the bar is shifted so it ends at the right inset. For
                        // example, 40 of 80 in a 90-pixel column gives a 45-pixel bar from
                        // x=Right-5-45.
                        if (this._settingPOC.Visible)
                        {

                            var domLeft = this._settingPOC.Rectangle.X + 5;
                            var domWidth = this._settingPOC.Rectangle.Width - 10;
                            var size = dataContainer.Size / maxSize;
                            var sizeMaximumWidth = this._settingPOC.Rectangle.Width - 10;

                            tempRectangle.X = domLeft;
                            tempRectangle.Width = domWidth;

                            var sizeWidth = (int) (size * sizeMaximumWidth);

                            if (this._settingPOC.ContentAlignment == ContentAlignmentType.AlignRight)
                            {
                                domLeft = tempRectangle.Right - sizeWidth;
                            }

                            // A one-pixel tick cannot hold a filled rectangle, so the bar becomes
                            // a line of the same length.
                            if (tickHeight == 1)
                            {
                                gr.DrawLine(
                                    isBid ? this._settingPOC.BidLevelBackResource.Pen : this._settingPOC.AskLevelBackResource.Pen,
                                    domLeft, yFormated, domLeft + sizeWidth, yFormated);
                            }
                            else
                            {
                                gr.FillRectangle(
                                    isBid ? this._settingPOC.BidLevelBackResource.Brush : this._settingPOC.AskLevelBackResource.Brush,
                                    new Rectangle(domLeft, yFormated, sizeWidth, tickHeight));
                            }

                            if (enableTextByEnoughHeight)
                            {
                                var textBrush = isBid ? this._settingPOC.BidTextBrush : this._settingPOC.AskTextBrush;

                                // Quantities go through the chart's formatter, with lots or units
                                // chosen by the symbol type. This reads CurrentSymbol.SymbolType
                                // directly.
                                gr.DrawString(this._chart.FormattedValueProvider.FormatQuantity(dataContainer.Size, CurrentSymbol, Application.Instance.NeedDisplayQuantityInLots(CurrentSymbol.SymbolType)),
                                    this._textHeight, textBrush, tempRectangle,
                                    this._settingPOC.ContentAlignment == ContentAlignmentType.AlignLeft ? this._stringFormatLeftCenter : this._stringFormatRightCenter);
                            }
                        }

                        // Same bar pattern as POC, scaled by Cumulative over maxCumulative.
                        if (this._settingCumulativeDelta.Visible)
                        {
                            var domLeft = this._settingCumulativeDelta.Rectangle.X + 5;
                            var domWidth = this._settingCumulativeDelta.Rectangle.Width - 10;
                            var size = dataContainer.Cumulative / maxCumulative;
                            var sizeMaximumWidth = this._settingCumulativeDelta.Rectangle.Width - 10;

                            tempRectangle.X = domLeft;
                            tempRectangle.Width = domWidth;

                            var sizeWidth = (int) (size * sizeMaximumWidth);

                            if (this._settingCumulativeDelta.ContentAlignment == ContentAlignmentType.AlignRight)
                            {
                                domLeft = tempRectangle.Right - sizeWidth;
                            }

                            if (tickHeight == 1)
                            {
                                gr.DrawLine(isBid
                                    ? this._settingCumulativeDelta.BidLevelBackResource.Pen
                                    : this._settingCumulativeDelta.AskLevelBackResource.Pen,
                                    domLeft, yFormated, domLeft + sizeWidth, yFormated);
                            }
                            else
                            {
                                gr.FillRectangle(isBid
                                    ? this._settingCumulativeDelta.BidLevelBackResource.Brush
                                    : this._settingCumulativeDelta.AskLevelBackResource.Brush,
                                    new Rectangle(domLeft, yFormated, sizeWidth, tickHeight));
                            }

                            if (enableTextByEnoughHeight)
                            {
                                var textBrush = isBid
                                    ? this._settingCumulativeDelta.BidTextBrush
                                    : this._settingCumulativeDelta.AskTextBrush;

                                gr.DrawString(
                                    this._chart.FormattedValueProvider.FormatQuantity(dataContainer.Cumulative, CurrentSymbol, Application.Instance.NeedDisplayQuantityInLots(CurrentSymbol.SymbolType)),
                                    this._textHeight, textBrush, tempRectangle,
                                    this._settingCumulativeDelta.ContentAlignment == ContentAlignmentType.AlignLeft ? this._stringFormatLeftCenter : this._stringFormatRightCenter);
                            }
                        }

                        // Same bar pattern scaled by Imbalance over maxImbalance. Its text uses
                        // the integer format instead of the quantity formatter.
                        if (this._settingHistoDir.Visible)
                        {
                            var domLeft = this._settingHistoDir.Rectangle.X + 5;
                            var domWidth = this._settingHistoDir.Rectangle.Width - 10;
                            var size = dataContainer.Imbalance / maxImbalance;
                            var sizeMaximumWidth = this._settingHistoDir.Rectangle.Width - 10;

                            tempRectangle.X = domLeft;
                            tempRectangle.Width = domWidth;

                            var sizeWidth = (int) (size * sizeMaximumWidth);

                            if (this._settingHistoDir.ContentAlignment == ContentAlignmentType.AlignRight)
                            {
                                domLeft = tempRectangle.Right - sizeWidth;
                            }

                            if (tickHeight == 1)
                            {
                                gr.DrawLine(
                                    isBid ? this._settingHistoDir.BidLevelBackResource.Pen : this._settingHistoDir.AskLevelBackResource.Pen,
                                    domLeft, yFormated, domLeft + sizeWidth, yFormated);
                            }
                            else
                            {
                                gr.FillRectangle(
                                    isBid ? this._settingHistoDir.BidLevelBackResource.Brush : this._settingHistoDir.AskLevelBackResource.Brush,
                                    new Rectangle(domLeft, yFormated, sizeWidth, tickHeight));
                            }

                            if (enableTextByEnoughHeight)
                            {
                                var textBrush = isBid ? this._settingHistoDir.BidTextBrush : this._settingHistoDir.AskTextBrush;

                                gr.DrawString(dataContainer.Imbalance.ToString(UiConstants.INTEGER_FORMAT), this._textHeight, textBrush, tempRectangle,
                                    this._settingHistoDir.ContentAlignment == ContentAlignmentType.AlignLeft ? this._stringFormatLeftCenter : this._stringFormatRightCenter);
                            }
                        }

                        // Volume bars are drawn last in the loop, on top of the cumulative
                        // outlines drawn earlier.
                        if (this._settingVolume.Visible)
                        {
                            var domLeft = this._settingVolume.Rectangle.X + 5;
                            var domWidth = this._settingVolume.Rectangle.Width - 10;
                            var size = dataContainer.Size / maxSize;
                            var sizeMaximumWidth = this._settingVolume.Rectangle.Width - 10;

                            tempRectangle.X = domLeft;
                            tempRectangle.Width = domWidth;

                            var sizeWidth = (int) (size * sizeMaximumWidth);

                            if (this._settingVolume.ContentAlignment == ContentAlignmentType.AlignRight)
                            {
                                domLeft = tempRectangle.Right - sizeWidth;
                            }

                            if (tickHeight == 1)
                            {
                                gr.DrawLine(isBid
                                    ? this._settingVolume.BidLevelBackResource.Pen
                                    : this._settingVolume.AskLevelBackResource.Pen,
                                    domLeft, yFormated, domLeft + sizeWidth, yFormated);
                            }
                            else
                            {
                                gr.FillRectangle(isBid
                                    ? this._settingVolume.BidLevelBackResource.Brush
                                    : this._settingVolume.AskLevelBackResource.Brush,
                                    new Rectangle(domLeft, yFormated, sizeWidth, tickHeight));
                            }

                            if (enableTextByEnoughHeight)
                            {
                                var textBrush = isBid
                                    ? this._settingVolume.BidTextBrush
                                    : this._settingVolume.AskTextBrush;
                                gr.DrawString(
                                    this._chart.FormattedValueProvider.FormatQuantity(dataContainer.Size, CurrentSymbol, Application.Instance.NeedDisplayQuantityInLots(CurrentSymbol.SymbolType)),
                                    this._textHeight, textBrush, tempRectangle,
                                    this._settingVolume.ContentAlignment == ContentAlignmentType.AlignLeft ? this._stringFormatLeftCenter : this._stringFormatRightCenter);
                            }
                        }

                        // Remembers this level's top edge for the overlap check of the next level.
                        yPrevious = yFormated;
                    }

                    // The totals band is the totals font height plus 8 pixels of padding, anchored
                    // to the panel's bottom.
                    var heightForSum = this._textTotalHeight.Height + 8;

                    this._dayVolumeRectangle.X = this.Rectangle.X + 4;
                    this._dayVolumeRectangle.Y = this.Rectangle.Y + this.Rectangle.Height - heightForSum;
                    this._dayVolumeRectangle.Width = this.Rectangle.Width - 4;
                    this._dayVolumeRectangle.Height = heightForSum;

                    // Total bid goes in the left half in the buy colour, and total ask in the
                    // right half in the sell colour, over a band that hides any bars beneath it.
                    if (this._showDayVolume)
                    {
                        gr.FillRectangle(this._primaryBack.Brush, this._dayVolumeRectangle);

                        gr.DrawString(
                            $"{this._chart.FormattedValueProvider.FormatQuantity(this._marketDepthDataProvider.TotalBid, CurrentSymbol, Application.Instance.NeedDisplayQuantityInLots(CurrentSymbol.SymbolType))}",
                            this._textTotalHeight,
                            this._dayVolume.Brush,
                            this._dayVolumeRectangle with{Width = this._dayVolumeRectangle.Width / 2},
                            this._stringFormatMiddleCenter);

                        gr.DrawString(
                            $"{this._chart.FormattedValueProvider.FormatQuantity(this._marketDepthDataProvider.TotalAsk, CurrentSymbol, Application.Instance.NeedDisplayQuantityInLots(CurrentSymbol.SymbolType))}",
                            this._textTotalHeight,
                            this._dayVolumeSell.Brush,
                            this._dayVolumeRectangle with{X = this._dayVolumeRectangle.X + this._dayVolumeRectangle.Width / 2, Width = this._dayVolumeRectangle.Width / 2},
                            this._stringFormatMiddleCenter);
                    }
                }
                catch (Exception e)
                {
                    // The failure ends this frame of the panel without propagating, so the rest of
                    // the chart keeps drawing.
                    Core.Instance.Loggers.Log(e);
                }
                finally
                {
                    // Runs on every path, including the early returns, restoring the caller's
                    // clip.
                    gr.SetClip(clipBounds);
                }
            }

            /// <summary>
            /// Periodic upkeep. It first lets the provider process its timer, then repopulates when
            /// the configured level count differs, then syncs the custom tick size when it is NaN
            /// or differs from the chart's tick size by more than double.Epsilon.
            /// </summary>
            public void TickAsync()
            {
                this._marketDepthDataProvider?.OnAsyncTimer();

                if (this.OrderFlowRendererSettings != null && this._marketDepthDataProvider != null && this.OrderFlowRendererSettings.DomLevelsCount != this._marketDepthDataProvider.Level2Count)
                {
                    this._marketDepthDataProvider.Populate(this.OrderFlowRendererSettings.DomLevelsCount);
                }

                if (this._marketDepthDataProvider is not null && this._chart?.Model is not null && (double.IsNaN(this._marketDepthDataProvider.CustomTickSize) || Math.Abs(this._chart.Model.CurrentSymbolTickSize - this._marketDepthDataProvider.CustomTickSize) > double.Epsilon))
                {
                    this._marketDepthDataProvider.CustomTickSize = this._chart.Model.CurrentSymbolTickSize;
                }
            }

            /// <summary>
            /// Outside the panel the base menu is used. Inside it, the menu lists the four column
            /// toggles, the totals toggle and a settings entry, all built anew on each call so
            /// their check marks reflect the current state.
            /// </summary>
            public override NativeContextMenu GetContextMenu(NativeMouseEventArgs e, ChartBase chart)
            {
                if (!this.Rectangle.Contains(e.Location))
                {
                    return base.GetContextMenu(e, chart);
                }

                var menuItems = new List<NativeMenuItem>
                {
                    ColumnMenuItem(this._settingVolume),
                    ColumnMenuItem(this._settingPOC),
                    ColumnMenuItem(this._settingCumulativeDelta),
                    ColumnMenuItem(this._settingHistoDir),
                    this._dayVolumeMenuItem,
                    this._settingsMenuItem
                };

                return new NativeContextMenu([])
                {
                    Items = menuItems
                };
            }

            /// <summary>
            /// Fills each column's Text from its Key. Titles and column menu items show null text
            /// until this has run.
            /// </summary>
            public override void Localize()
            {
                base.Localize();

                this._settingHistoDir.Text = loc._(this._settingHistoDir.Key, null, UiConstants.LOCALIZATION_GROUP);
                this._settingPOC.Text = loc._(this._settingPOC.Key, null, UiConstants.LOCALIZATION_GROUP);
                this._settingCumulativeDelta.Text = loc._(this._settingCumulativeDelta.Key, null, UiConstants.LOCALIZATION_GROUP);
                this._settingVolume.Text = loc._(this._settingVolume.Key, null, UiConstants.LOCALIZATION_GROUP);
            }

            /// <summary>
            /// Unsubscribes the quote handler before disposing the provider, so a late quote cannot
            /// reach this renderer through it.
            /// </summary>
            public override void Dispose()
            {
                this._stringFormatLeftCenter.Dispose();
                this._stringFormatCenterWithTrimming.Dispose();

                if (this._marketDepthDataProvider != null)
                {
                    this._marketDepthDataProvider.OnNewLevel2Quote -= this.MarketDepthDataProvider_OnNewLevel2Quote;
                    this._marketDepthDataProvider.Dispose();
                }

                base.Dispose();
            }

            /// <summary>
            /// Records the press point on every call. A left press on the separator strip starts a
            /// width drag. Otherwise, a left press on a visible column's border handle, when the
            /// column has a visible neighbour, starts a column drag. Both capture the mouse and
            /// consume the event.
            /// </summary>
            public override bool ProcessMouseDown(ChartMouseNativeEventArgs e)
            {
                if (!this.Visible)
                {
                    return base.ProcessMouseDown(e);
                }

                this._resizingStartPoint = e.Location;

                if (e.Button == NativeMouseButtons.Left && this._leftRectangle.Contains(e.Location))
                {
                    // The starting width is kept so moves compute from a fixed origin and do not
                    // accumulate rounding.
                    this._resizingStartWidth = this.PreferredWidth;

                    e.NeedMouseCapture = true;
                    this._resizingState = ResizingMode.DomMethod;

                    return true;
                }

                // если нажали левую кнопку мыши
                if (e.Button == NativeMouseButtons.Left)
                {
                    foreach (var column in this._columns)
                    {
                        if (!column.Visible)
                            continue;

                        // The last visible column has no neighbour to trade width with, so its
                        // right edge is not a handle.
                        if (this.ShouldBeResized(column) is null)
                            continue;

                        if (column.ResizingRectangle.Contains(e.Location))
                        {
                            this._resizingStartColumn = column;
                            e.NeedMouseCapture = true;
                            this._resizingState = ResizingMode.ColumnResize;

                            return true;
                        }
                    }
                }

                return base.ProcessMouseDown(e);
            }

            /// <summary>
            /// Applies an active drag and consumes the event. In the other states it defers to the
            /// base class.
            /// </summary>
            public override bool ProcessMouseMove(ChartMouseNativeEventArgs e)
            {
                if (!this.Visible)
                {
                    return base.ProcessMouseMove(e);
                }

                if (this._resizingState == ResizingMode.DomMethod)
                {
                    var offset = e.Location.X - this._resizingStartPoint.X;
                    // Dragging left widens the panel because the offset is subtracted. From 200,
                    // moving 30 pixels left gives 230, and moving 180 pixels right gives 20, which
                    // is clamped to 50.
                    var nextWidth = this._resizingStartWidth - offset;
                    nextWidth = Math.Max(50, nextWidth);

                    if (this.PreferredWidth != nextWidth)
                    {
                        this.PreferredWidth = nextWidth;

                        // Layout runs only when the width actually changed, while a redraw is
                        // requested on every drag move.
                        this._chart.windowsContainer.LayoutWindows();
                    }

                    e.NeedRedraw = true;

                    return true;
                }

                if (this._resizingState == ResizingMode.ColumnResize)
                {
                    // The neighbour is looked up again on each move, because visibility can
                    // change. With no visible neighbour, the move falls through to the base class.
                    var nextColumn = this.ShouldBeResized(this._resizingStartColumn);

                    if (nextColumn == null)
                    {
                        return base.ProcessMouseMove(e);
                    }

                    var columnsLeftBorder = this._resizingStartColumn!.Rectangle.Left;
                    var columnsRightBorder = nextColumn.Rectangle.Right;
                    var cursorPosition = e.Location.X;

                    // The cursor is kept 20 pixels inside both outer edges, so neither column can
                    // shrink below that span on screen.
                    cursorPosition = Math.Max(cursorPosition, columnsLeftBorder + 20);
                    cursorPosition = Math.Min(cursorPosition, columnsRightBorder - 20);

                    var columnsWidthSum = this._resizingStartColumn.Width + nextColumn.Width;

                    // The two columns' combined weight is split in proportion to the cursor's
                    // place in their combined screen span. For example, span 10 to 210, weights
                    // 80+80 and cursor at 60 give 40 and 120. The sum is preserved, so other
                    // columns keep their share.
                    this._resizingStartColumn.Width = (int) Math.Round((cursorPosition - columnsLeftBorder) / (1d * (columnsRightBorder - columnsLeftBorder)) * columnsWidthSum);
                    nextColumn.Width = columnsWidthSum - this._resizingStartColumn.Width;

                    e.NeedRedraw = true;

                    return true;
                }

                return base.ProcessMouseMove(e);
            }

            /// <summary>
            /// Ends any drag whatever the button, clearing all drag state before the base class
            /// sees the event.
            /// </summary>
            public override bool ProcessMouseUp(ChartMouseNativeEventArgs e)
            {
                this._resizingState = ResizingMode.None;

                this._resizingStartWidth = 0;

                this._resizingStartColumn = null;

                return base.ProcessMouseUp(e);
            }

            /// <summary>
            /// Shows the split cursor while dragging, over the separator strip, or over any column
            /// border that ProcessMouseDown would accept as a handle.
            /// </summary>
            internal override NativeCursors GetCursor(ChartMouseNativeEventArgs a)
            {
                if (this._resizingState == ResizingMode.DomMethod || this._leftRectangle.Contains(a.Location))
                {
                    return NativeCursors.VSplit;
                }

                if (this._resizingState == ResizingMode.ColumnResize)
                {
                    return NativeCursors.VSplit;
                }

                foreach (var column in this._columns)
                {
                    if (!column.Visible)
                        continue;

                    if (this.ShouldBeResized(column) is null)
                        continue;

                    if (column.ResizingRectangle.Contains(a.Location))
                    {
                        return NativeCursors.VSplit;
                    }
                }

                return base.GetCursor(a);
            }

            /// <summary>
            /// Returns the next visible column after the given one in _columns order, or null when
            /// the argument is null or nothing visible follows. For example, with only volume and
            /// histogram visible, volume yields histogram and histogram yields null.
            /// </summary>
            private ColumnSettings? ShouldBeResized(ColumnSettings? a)
            {
                if (a is null)
                    return null;

                var startIndex = this._columns.IndexOf(a);

                if (startIndex == -1 && startIndex == this._columns.Count - 1)
                {
                    return null;
                }

                for (var i = startIndex + 1; i < this._columns.Count; i++)
                {
                    if (!this._columns[i].Visible)
                        continue;

                    return this._columns[i];
                }

                return null;
            }

            /// <summary>
            /// Builds the persisted settings tree: base items, a totals group, one group per column
            /// under the same keys the setter reads, and the panel width as a hidden item.
            /// </summary>
            public override IList<SettingItem> Settings
            {
                get
                {
                    var result = base.Settings;

                    // Ties the visibility of the font and colour items to the DARK_MODE_KEY switch
                    // being true. In this group that switch stores _showDayVolume.
                    var relation = new SettingItemRelationVisibility(SettingsHolderKeys.DARK_MODE_KEY, true);

                    // PairColor holds buy first and sell second, matching how the setter assigns
                    // Color1 and Color2.
                    result.Add(new SettingItemGroup(SettingsHolderKeys.DAY_VOLUME_KEY, new List<SettingItem>
                    {
                        new SettingItemBooleanSwitcher(SettingsHolderKeys.DARK_MODE_KEY, this._showDayVolume)
                        {
                            Text = loc._(SettingsHolderKeys.DARK_MODE_TEXT, null, UiConstants.LOCALIZATION_GROUP)
                        },
                        new SettingItemFont(SettingsHolderKeys.FONT_KEY, this._textTotalHeight)
                        {
                            Text = loc._(UiConstants.VOLUME_FONT_TEXT, null, UiConstants.LOCALIZATION_GROUP),
                            Relation = relation
                        },
                        new SettingItemPairColor(SettingsHolderKeys.VOLUME_TEXT_COLOR_KEY, new PairColor(this._dayVolume.Color, this._dayVolumeSell.Color, loc._(UiConstants.BUY_TEXT, null, UiConstants.LOCALIZATION_GROUP), loc._(UiConstants.SELL_TEXT, null, UiConstants.LOCALIZATION_GROUP)))
                        {
                            Text = loc._(UiConstants.VOLUME_TEXT_COLOR_TEXT, null, UiConstants.LOCALIZATION_GROUP),
                            Relation = relation
                        }
                    }));
                    result.Add(new SettingItemGroup(UiConstants.DOM_METHOD, this._settingVolume.Settings));
                    result.Add(new SettingItemGroup(UiConstants.POC, this._settingPOC.Settings));
                    result.Add(new SettingItemGroup(UiConstants.CUMULATIVE, this._settingCumulativeDelta.Settings));
                    result.Add(new SettingItemGroup(UiConstants.HISTO_DIR, this._settingHistoDir.Settings));
                    // Hidden from the settings UI but saved, so a dragged width survives a reload.
                    result.Add(new SettingItemInteger(SettingsHolderKeys.WIDTH_KEY, this.PreferredWidth)
                    {
                        VisibilityMode = VisibilityMode.Hide
                    });

                    return result;
                }
                // Applies base settings first, then each group only if its key is present, keeping
                // current values otherwise. An exception stops the remaining steps silently,
                // leaving the earlier ones applied.
                set
                {
                    base.Settings = value;

                    try
                    {
                        if (value.TryGetValue(UiConstants.POC, out IList<SettingItem> pocSettings))
                        {
                            this._settingPOC.Settings = pocSettings;
                        }

                        if (value.TryGetValue(UiConstants.CUMULATIVE, out IList<SettingItem> cumulativeSettings))
                        {
                            this._settingCumulativeDelta.Settings = cumulativeSettings;
                        }

                        if (value.TryGetValue(UiConstants.HISTO_DIR, out IList<SettingItem> histogramSettings))
                        {
                            this._settingHistoDir.Settings = histogramSettings;
                        }

                        if (value.TryGetValue(UiConstants.DOM_METHOD, out IList<SettingItem> domSettings))
                        {
                            this._settingVolume.Settings = domSettings;
                        }

                        // When the width key is absent, the current PreferredWidth is kept as the
                        // default.
                        this.PreferredWidth = value.GetValueOrDefault(this.PreferredWidth, SettingsHolderKeys.WIDTH_KEY);

                        if (value.TryGetValue(SettingsHolderKeys.DAY_VOLUME_KEY, out IList<SettingItem> extraSettings))
                        {
                            var settings = new SettingsHolder(extraSettings);
                            
                            if (settings.TryGetValue(SettingsHolderKeys.DARK_MODE_KEY, out var showDayVolume))
                            {
                                // The totals switch is stored under DARK_MODE_KEY inside the
                                // DAY_VOLUME_KEY group, mirroring the getter.
                                this._showDayVolume = (bool) showDayVolume.Value;
                            }

                            if (settings.TryGetValue(SettingsHolderKeys.FONT_KEY, out var textTotalFont))
                            {
                                this._textTotalHeight = textTotalFont.GetValue<Font>();
                            }

                            if (settings.TryGetValue(SettingsHolderKeys.VOLUME_TEXT_COLOR_KEY, out var dayVolumeText))
                            {
                                var pairColor = dayVolumeText.GetValue<PairColor>();
                                this._dayVolume.Color = pairColor.Color1;
                                this._dayVolumeSell.Color = pairColor.Color2;
                            }
                        }

                    }
                    catch
                    {
                    }
                }
            }

            /// <summary>
            /// Per-column state: persisted options (visibility, width weight, alignment, colours)
            /// and a layout Rectangle that Draw recomputes on every frame.
            /// </summary>
            private class ColumnSettings : ICustomizable, IThemeChanged
            {
                public string Key { get; init; }
                public string? Text { get; set; }
                public bool Visible { get; set; }
                /// <summary>
                /// A relative weight, not pixels. Draw converts it to a share of the panel width,
                /// and column dragging redistributes it between neighbours.
                /// </summary>
                public int Width { get; set; }
                public ContentAlignmentType ContentAlignment { get; private set; }
                public ColorResource AskLevelBackResource { get; private set; } = null!;
                public SolidBrush AskTextBrush { get; private set; } = null!;
                public ColorResource BidLevelBackResource { get; private set; } = null!;
                public SolidBrush BidTextBrush { get; private set; } = null!;
                /// <summary>
                /// Color.Empty means no background fill, since Draw checks IsEmpty. Each assignment
                /// builds a new brush to match.
                /// </summary>
                public Color CustomBackColor
                {
                    get => this._customBackColor;
                    private set
                    {
                        this._customBackColor = value;
                        this.CustomColumnBackBrush = new SolidBrush(value);
                    }
                }
                public SolidBrush CustomColumnBackBrush { get; private set; } = null!;
                public Rectangle Rectangle { get; set; }
                /// <summary>
                /// Hit area for border dragging: six pixels centred on the right edge (Right-3 to
                /// Right+3) over the full column height.
                /// </summary>
                public Rectangle ResizingRectangle => new Rectangle(this.Rectangle.Right - 3, this.Rectangle.Y, 6, this.Rectangle.Height);

                /// <summary>
                /// Built fresh from the current state on each read. The Width item is hidden but
                /// saved, and the pair colours put text first and back second.
                /// </summary>
                public virtual IList<SettingItem> Settings
                {
                    get
                    {
                        var separatorResizable = new SettingItemSeparatorGroup(string.Empty, 0);

                        var resizingModeOptions = this.ResizingModeOptions();

                        return new List<SettingItem>()
                        {
                            new SettingItemBooleanSwitcher(SettingsHolderKeys.VISIBLE_KEY, this.Visible)
                            {
                                Text = loc._(SettingsHolderKeys.VISIBLE_KEY, null, UiConstants.LOCALIZATION_GROUP)
                            },
                            new SettingItemInteger(SettingsHolderKeys.WIDTH_KEY, this.Width)
                            {
                                VisibilityMode = VisibilityMode.Hide
                            },
                            new SettingItemSelectorLocalized(SettingsHolderKeys.CONTENT_ALIGNMENT_KEY, resizingModeOptions.GetItemByValue((int) this.ContentAlignment), resizingModeOptions)
                            {
                                Text = loc._(SettingsHolderKeys.CONTENT_ALIGNMENT_TEXT, null, UiConstants.LOCALIZATION_GROUP),
                                SeparatorGroup = separatorResizable
                            },
                            new SettingItemColor(SettingsHolderKeys.BG_COLOR_KEY, this.CustomBackColor)
                            {
                                AllowDisableColor = true,
                                Text = loc._(SettingsHolderKeys.BG_COLOR_TEXT, null, UiConstants.LOCALIZATION_GROUP),
                                SeparatorGroup = separatorResizable
                            },
                            new SettingItemPairColor(SettingsHolderKeys.BID_COLOR_KEY, new PairColor(this.BidTextBrush.Color, this.BidLevelBackResource.Color, loc._(UiConstants.TEXT_AND_BACK_COLOR_TEXT1, null, UiConstants.LOCALIZATION_GROUP), loc._(UiConstants.TEXT_AND_BACK_COLOR_TEXT2, null, UiConstants.LOCALIZATION_GROUP)))
                            {
                                Text = loc._(SettingsHolderKeys.BID_COLOR_TEXT, null, UiConstants.LOCALIZATION_GROUP),
                                SeparatorGroup = separatorResizable
                            },
                            new SettingItemPairColor(SettingsHolderKeys.ASK_COLOR_KEY, new PairColor(this.AskTextBrush.Color, this.AskLevelBackResource.Color, loc._(UiConstants.TEXT_AND_BACK_COLOR_TEXT1, null, UiConstants.LOCALIZATION_GROUP), loc._(UiConstants.TEXT_AND_BACK_COLOR_TEXT2, null, UiConstants.LOCALIZATION_GROUP)))
                            {
                                Text = loc._(SettingsHolderKeys.ASK_COLOR_TEXT, null, UiConstants.LOCALIZATION_GROUP),
                                SeparatorGroup = separatorResizable
                            },
                        };
                    }
                    // Every key is optional. Pair colours assign Color1 to the text brush and
                    // Color2 to the level back colour, in the same order the getter writes them.
                    set
                    {
                        var settings = new SettingsHolder(value);

                        if (settings.TryGetValue(SettingsHolderKeys.VISIBLE_KEY, out var visible))
                        {
                            this.Visible = (bool) visible.Value;
                        }
                        if (settings.TryGetValue(SettingsHolderKeys.WIDTH_KEY, out var width))
                        {
                            this.Width = (int) width.Value;
                        }
                        if (settings.TryGetValue(SettingsHolderKeys.BG_COLOR_KEY, out var backColorSettings))
                        {
                            // Goes through the private setter, which also rebuilds
                            // CustomColumnBackBrush.
                            this.CustomBackColor = (Color)backColorSettings.Value;
                        }
                        if (settings.TryGetValue(SettingsHolderKeys.ASK_COLOR_KEY, out var askColorSettings))
                        {
                            if (askColorSettings?.Value is PairColor pairColor)
                            {
                                this.AskTextBrush = new SolidBrush(pairColor.Color1);
                                this.AskLevelBackResource = new ColorResource(pairColor.Color2);
                            }
                        }
                        if (settings.TryGetValue(SettingsHolderKeys.BID_COLOR_KEY, out var bidColorSettings))
                        {
                            if (bidColorSettings?.Value is PairColor pairColor)
                            {
                                this.BidTextBrush = new SolidBrush(pairColor.Color1);
                                this.BidLevelBackResource = new ColorResource(pairColor.Color2);
                            }
                        }
                        if (settings.TryGetValue(SettingsHolderKeys.CONTENT_ALIGNMENT_KEY, out var resizingModeSetting))
                        {
                            // The selector's value is the enum's int, as written by
                            // ResizingModeOptions, so it casts straight back.
                            this.ContentAlignment = (ContentAlignmentType)(int)((SelectItem)resizingModeSetting.Value).Value;
                        }
                    }
                }

                /// <summary>
                /// Alignment choices whose values are the enum ints. This lets GetItemByValue find
                /// the current choice and lets the setters cast a selection back.
                /// </summary>
                protected List<SelectItem> ResizingModeOptions()
                {
                    return new List<SelectItem>()
                    {
                        new SelectItem(UiConstants.ALIGN_LEFT, (int) ContentAlignmentType.AlignLeft),
                        new SelectItem(UiConstants.ALIGN_RIGHT, (int) ContentAlignmentType.AlignRight)
                    };
                }

                /// <summary>
                /// Resets to theme defaults: no custom background, level backs in the sell and buy
                /// colours at alpha 100, and primary-coloured text for both sides.
                /// </summary>
                public virtual void OnThemeChanged()
                {
                    this.CustomBackColor = Color.Empty;

                    this.AskLevelBackResource = new ColorResource(Color.FromArgb(100, Application.Instance.Themes.SelectedTheme.SellColor));
                    this.AskTextBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.PrimaryTextColor);
                    this.BidLevelBackResource = new ColorResource(Color.FromArgb(100, Application.Instance.Themes.SelectedTheme.BuyColor));
                    this.BidTextBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.PrimaryTextColor);
                }

                private Color _customBackColor;
            }

            /// <summary>
            /// Column with cumulative outline colours and a separate alignment for those outlines,
            /// used only by the DOM_METHOD column.
            /// </summary>
            private class DomMethodColumnSettings : ColumnSettings
            {
                public ColorResource AskCumulativeLevelBackResource { get; private set; } = null!;

                public ColorResource BidCumulativeLevelBackResource { get; private set; } = null!;


                /// <summary>
                /// Runs after the base reset and also resets the outline colours to the sell and
                /// buy theme colours at alpha 100.
                /// </summary>
                public override void OnThemeChanged()
                {
                    base.OnThemeChanged();
                    this.AskCumulativeLevelBackResource = new ColorResource(Color.FromArgb(100, Application.Instance.Themes.SelectedTheme.SellColor));
                    this.BidCumulativeLevelBackResource = new ColorResource(Color.FromArgb(100, Application.Instance.Themes.SelectedTheme.BuyColor));
                }

                /// <summary>
                /// Appends the outline alignment and colour items to the base list under their own
                /// separator group.
                /// </summary>
                public override IList<SettingItem> Settings
                {
                    get
                    {
                        var result = base.Settings;

                        var resizingModeOptions = this.ResizingModeOptions();

                        var separatorResizable = new SettingItemSeparatorGroup(string.Empty, 10);

                        result.Add(new SettingItemSelectorLocalized(SettingsHolderKeys.ALIGNMENT_KEY, resizingModeOptions.GetItemByValue((int) this.ContentCumulativeAlignment), resizingModeOptions)
                        {
                            Text = loc._(SettingsHolderKeys.ALIGNMENT_TEXT, null, UiConstants.LOCALIZATION_GROUP),
                            SeparatorGroup = separatorResizable
                        });

                        result.Add(new SettingItemColor(SettingsHolderKeys.BID_KEY, this.BidCumulativeLevelBackResource.Color)
                        {
                            Text = loc._(SettingsHolderKeys.BID_TEXT, null, UiConstants.LOCALIZATION_GROUP),
                            SeparatorGroup = separatorResizable
                        });

                        result.Add(new SettingItemColor(SettingsHolderKeys.ASK_KEY, this.AskCumulativeLevelBackResource.Color)
                        {
                            Text = loc._(SettingsHolderKeys.ASK_TEXT, null, UiConstants.LOCALIZATION_GROUP),
                            SeparatorGroup = separatorResizable
                        });

                        return result;
                    }
                    // Unlike the base class, this changes the Color of the existing resources, so
                    // OnThemeChanged must already have created them, as the renderer's constructor
                    // does.
                    set
                    {
                        base.Settings = value;

                        var settings = new SettingsHolder(value);

                        if (settings.TryGetValue(SettingsHolderKeys.ASK_KEY, out var ask))
                        {
                            this.AskCumulativeLevelBackResource.Color = (Color)ask.Value;
                        }

                        if (settings.TryGetValue(SettingsHolderKeys.BID_KEY, out var bid))
                        {
                            this.BidCumulativeLevelBackResource.Color = (Color)bid.Value;
                        }

                        if (settings.TryGetValue(SettingsHolderKeys.ALIGNMENT_KEY, out var align))
                        {
                            this.ContentCumulativeAlignment = (ContentAlignmentType)(int)((SelectItem)align.Value).Value;
                        }
                    }
                }

                /// <summary>
                /// Defaults to AlignLeft. It chooses which inset the cumulative outlines grow from
                /// and close against.
                /// </summary>
                public ContentAlignmentType ContentCumulativeAlignment { get; set; }
            }

            /// <summary>
            /// The check mark is captured when the item is built, and a click flips the column's
            /// visibility for the next Draw.
            /// </summary>
            private static NativeMenuItem ColumnMenuItem(ColumnSettings columnSettings) => new NativeMenuItem()
            {
                Text = columnSettings.Text,
                ClickType = NativeMenuClickType.Classic,
                IsCheckable = true,
                Checked = columnSettings.Visible,
                Action = item =>
                {
                    columnSettings.Visible = !columnSettings.Visible;
                }
            };

            /// <summary>
            /// Reflects the current totals switch when built, and a click flips it.
            /// </summary>
            private NativeMenuItem DayVolumeMenuItem() => new NativeMenuItem()
            {
                Text = loc._(UiConstants.DAY_VOLUME_TEXT, null, UiConstants.LOCALIZATION_GROUP),
                ClickType = NativeMenuClickType.Classic,
                IsCheckable = true,
                Checked = this._showDayVolume,
                Action = _ =>
                {
                    this._showDayVolume = !this._showDayVolume;
                }
            };

            /// <summary>
            /// Expression-bodied, so each context menu gets a new item with a current check mark.
            /// </summary>
            private NativeMenuItem _dayVolumeMenuItem => this.DayVolumeMenuItem();

            /// <summary>
            /// Asks the chart to open the settings view for the indicator settings section.
            /// </summary>
            private NativeMenuItem _settingsMenuItem => new NativeMenuItem()
            {
                Text = loc._(UiConstants.SETTINGS_TEXT, null, UiConstants.LOCALIZATION_GROUP),
                Action = _ =>
                {
                    this._chart?.CallSettingsRequested(UiConstants.SETTINGS_INDICATOR);
                }
            };

        }
    }
}
