/*
 * Draws the live bid, ask and Last or Mark price markers, lines, spread area and price labels over
 * a chart window that shows a cash item series, and exposes their look as settings. Draw reads the
 * symbol's quotes through GetBidAsk and its Last or Mark price through GetSignedSpread, maps them
 * into the series' Absolute, Relative or Log space, then queues DrawPricePointer entries on the
 * drawing parameters and paints lines, rectangles and strings directly. Colours, brushes and pens
 * live in fields that the private colour and LineOptions properties keep in step, so the
 * LineOptions must be assigned before any colour is. The Settings getter builds a Spread group
 * whose items and visibility callbacks read this state, and the setter reads the same keys back in
 * a fixed order.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart;

using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface;
using TradingPlatform.BusinessLayer.Utils;
using PresentationLayer.Charts.Enums;

/// <summary>
/// class for drawing of chart spreads.
/// </summary>
public class ChartSpreadRenderer : ChartBaseRenderer
{
    /// <summary>
    /// text inset.
    /// </summary>
    private const int textInset = 27;

    /// <summary>
    /// price indicator drawing type.
    /// </summary>
    private const string priceIndicatorDrawingTypeKey = "PriceIndicatorDrawingType";

    /// <summary>
    /// Reference to the chart.
    /// </summary>
    protected Chart chart;

    /// <summary>
    /// brush of spread indicator.
    /// </summary>
    private SolidBrush spreadRectagleBrush;

    /// <summary>
    /// brush of crossed spread area.
    /// </summary>
    private SolidBrush crossedSpreadBrush;

    /// <summary>
    /// brush of last indicator border.
    /// </summary>
    private SolidBrush lastIndicatorBorderBrush;

    /// <summary>
    /// Brush for background of additional text.
    /// </summary>
    private SolidBrush additionalTextBackgroundBrush;

    /// <summary>
    /// Color of text in price indicator.
    /// </summary>
    private Color bidTextIndicatorColor;

    /// <summary>
    /// Color of text in price indicator.
    /// </summary>
    private Color askTextIndicatorColor;

    /// <summary>
    /// Color of spread indicator.
    /// </summary>
    private Color spreadIndicatorColor;

    /// <summary>
    /// Color of text in price indicator.
    /// </summary>
    private Color lastTextIndicatorColor;

    /// <summary>
    /// Color of additional text in price indicator.
    /// </summary>
    private Color additionalTextColor;

    /// <summary>
    /// bid line.
    /// </summary>
    private Pen bidIndicatorPen;

    /// <summary>
    /// border of text rectangle of bid indicator.
    /// </summary>
    private SolidBrush bidIndicatorBorderBrush;

    /// <summary>
    /// text rectangle of bid indicator.
    /// </summary>
    private SolidBrush bidIndicatorBrush;

    /// <summary>
    /// ask pen.
    /// </summary>
    private Pen askIndicatorPen;

    /// <summary>
    /// border of text rectangle of ask indicator.
    /// </summary>
    private SolidBrush askIndicatorBorderBrush;

    /// <summary>
    /// text rectangle of ask indicator.
    /// </summary>
    private SolidBrush askIndicatorBrush;

    /// <summary>
    /// pen of last indicator.
    /// </summary>
    private Pen lastIndicatorPen;

    /// <summary>
    /// background of last indicator.
    /// </summary>
    private SolidBrush lastIndicatorBackgroundBrush;

    /// <summary>
    /// Type of price indicator draw.
    /// </summary>
    private ChartPriceIndicatorType priceIndicatorDrawingType;

    /// <summary>
    /// Type of spread drawing.
    /// </summary>
    private ChartSpreadType spreadTypeDraw;

    /// <summary>
    /// bid indicator line options.
    /// </summary>
    private LineOptions bidLineOptions;

    /// <summary>
    /// ask indicator line options.
    /// </summary>
    private LineOptions askLineOptions;

    /// <summary>
    /// last indicator line options.
    /// </summary>
    private LineOptions lastLineOptions;

    /// <summary>
    /// last markers font.
    /// </summary>
    private readonly Font additionalMarkersFont;

    /// <summary>
    /// Show markers of crosses spread.
    /// </summary>
    private bool showMarkersOfSpread;

    /// <summary>
    /// Show additional text in price markers.
    /// </summary>
    private bool showAdditionalTextPreferences;

    /// <summary>
    /// Type of spread price indicator draw.
    /// </summary>
    public ChartPriceIndicatorType PriceIndicatorDrawingType
    {
        get => priceIndicatorDrawingType;
        set => priceIndicatorDrawingType = value;
    }

    /// <summary>
    /// Color of bid price indicator.
    /// </summary>
    private Color BidIndicatorColor
    {
        // The colour lives on the LineOptions object, so reading it reflects any change made to
        // that object.
        get => BidLineOptions.Color;
        set
        {
            // LineOptions is a class here, so this writes into the shared BidLineOptions instance,
            // the same one the Settings getter hands to its line-options item; bidIndicatorBrush
            // and bidIndicatorPen must already exist, which the BidLineOptions setter guarantees.
            BidLineOptions.Color = value;
            bidIndicatorBrush.Color = value;
            bidIndicatorPen.Color = value;
        }
    }

    /// <summary>
    /// Bid line options.
    /// </summary>
    private LineOptions BidLineOptions
    {
        get => bidLineOptions;
        set
        {
            bidLineOptions = value;
            // Replacing the options rebuilds the brush and pen: the pen takes the new width and,
            // through Utils.ProcessPen, the line style, while both start as Color.Empty until the
            // colour setter below paints them.
            bidIndicatorBrush = new SolidBrush(Color.Empty);
            bidIndicatorPen = new Pen(Color.Empty, value.Width);
            Utils.ProcessPen(this.bidIndicatorPen, value.LineStyle);
            // Routes through BidIndicatorColor so the brush and pen take value.Color; writing
            // value.Color back onto value itself changes nothing.
            BidIndicatorColor = value.Color;
        }
    }

    /// <summary>
    /// Color of ask price indicator.
    /// </summary>
    private Color AskIndicatorColor
    {
        get => AskLineOptions.Color;
        set
        {
            // Same scheme as BidIndicatorColor: the colour goes into the shared AskLineOptions
            // object, then into askIndicatorBrush and askIndicatorPen, which the AskLineOptions
            // setter must have created first.
            AskLineOptions.Color = value;
            askIndicatorBrush.Color = value;
            askIndicatorPen.Color = value;
        }
    }

    /// <summary>
    /// Ask line options.
    /// </summary>
    private LineOptions AskLineOptions
    {
        get => askLineOptions;
        set
        {
            askLineOptions = value;
            // Fresh brush and pen for the new options, with width and style taken from value and
            // colour filled in by AskIndicatorColor two lines below.
            askIndicatorBrush = new SolidBrush(Color.Empty);
            askIndicatorPen = new Pen(Color.Empty, value.Width);
            Utils.ProcessPen(this.askIndicatorPen, value.LineStyle);
            AskIndicatorColor = value.Color;
        }
    }

    /// <summary>
    /// Color of last price indicator.
    /// </summary>
    private Color LastIndicatorColor
    {
        get => LastLineOptions.Color;

        set
        {
            // The last-price colour drives both the pointer background brush and the pen of the
            // horizontal line that Draw paints at the Last or Mark price.
            LastLineOptions.Color = value;
            lastIndicatorBackgroundBrush.Color = value;
            lastIndicatorPen.Color = value;
        }
    }

    /// <summary>
    /// Last line options.
    /// </summary>
    private LineOptions LastLineOptions
    {
        get => lastLineOptions;
        set
        {
            lastLineOptions = value;
            // As with bid and ask, the brush and pen are rebuilt here and coloured by
            // LastIndicatorColor.
            lastIndicatorBackgroundBrush = new SolidBrush(Color.Empty);
            lastIndicatorPen = new Pen(Color.Empty, value.Width);
            Utils.ProcessPen(this.lastIndicatorPen, value.LineStyle);
            LastIndicatorColor = value.Color;
        }
    }

    /// <summary>
    /// Color of bid text price indicator.
    /// </summary>
    private Color BidTextIndicatorColor
    {
        get => bidTextIndicatorColor;

        set
        {
            bidTextIndicatorColor = value;
            // A new brush is made on every assignment; Draw passes it as the second brush of bid
            // pointers.
            bidIndicatorBorderBrush = new SolidBrush(bidTextIndicatorColor);
        }
    }

    /// <summary>
    /// Color of ask text price indicator.
    /// </summary>
    private Color AskTextIndicatorColor
    {
        get => askTextIndicatorColor;

        set
        {
            askTextIndicatorColor = value;
            // Same as BidTextIndicatorColor, for the second brush of ask pointers.
            askIndicatorBorderBrush = new SolidBrush(askTextIndicatorColor);
        }
    }

    /// <summary>
    /// Color of spread indicator.
    /// </summary>
    private Color SpreadIndicatorColor
    {
        get => spreadIndicatorColor;

        set
        {
            spreadIndicatorColor = value;
            // Only the Area spread type uses this brush, for the case where the ask screen Y is at
            // or above the bid screen Y.
            spreadRectagleBrush = new SolidBrush(spreadIndicatorColor);
        }
    }

    /// <summary>
    /// Color of last text price indicator.
    /// </summary>
    internal Color LastTextIndicatorColor
    {
        get => lastTextIndicatorColor;

        set
        {
            lastTextIndicatorColor = value;
            // Draw passes lastIndicatorBorderBrush as the second brush of the Last or Mark
            // pointer.
            lastIndicatorBorderBrush = new SolidBrush(lastTextIndicatorColor);
        }
    }

    /// <summary>
    /// Color of additional text price indicator.
    /// </summary>
    internal Color AdditionalTextColor
    {
        get => additionalTextColor;

        set
        {
            additionalTextColor = value;
            // Used as AdditionalTextBrush on the Last or Mark pointer when
            // showAdditionalTextPreferences is on.
            additionalTextBackgroundBrush = new SolidBrush(additionalTextColor);
        }
    }

    /// <summary>
    /// Initializes a new instance of the <see cref="ChartSpreadRenderer"/> class.
    /// </summary>
    /// <param name="chart">parent chart.</param>
    public ChartSpreadRenderer(Chart chart)
    {
        // The chart supplies the data type setting, the main renderers and the price scale
        // alignment read by Draw, Settings and GetCurrentBarXCoordinate.
        this.chart = chart;

        // Defaults: no spread figure, and a scale marker with a full-width line.
        this.spreadTypeDraw = ChartSpreadType.None;
        this.PriceIndicatorDrawingType = ChartPriceIndicatorType.ScaleMarkerWithLine;

        // LineOptions must be assigned before ThemeChanged below, because the colour setters it
        // calls write into the brushes and pens these setters create.
        this.AskLineOptions = new LineOptions { WithCheckBox = false, Enabled = true };
        this.BidLineOptions = new LineOptions { WithCheckBox = false, Enabled = true };
        this.LastLineOptions = new LineOptions { WithCheckBox = false, Enabled = true };
        this.showMarkersOfSpread = false;
        this.additionalMarkersFont = new Font(Resources.Fonts.Regular9F, FontStyle.Regular);

        // crossedSpreadBrush is still null here, so ThemeChanged passes its guard and assigns
        // every colour from the selected theme.
        this.ThemeChanged(true);
        this.Localize();
    }

    /// <summary>
    /// Draws spread.
    /// </summary>
    /// <param name="gr">An instance to <see cref="Graphics"/> class.</param>
    /// <param name="window">The window.</param>
    /// <param name="windowsContainer">The windows container.</param>
    /// <param name="advParams">An instance to <see cref="ChartRendererDrawingAdvancedParams"/> class.</param>
    public override void Draw(
        Graphics gr,
        ChartWindow window,
        ChartWindowsContainerBase windowsContainer,
        object advParams = null)
    {
        // Both early exits here leave the clip untouched; advParams defaults to null, which fails
        // the type pattern below and also returns.
        if (!Visible)
        {
            return;
        }

        if (!(advParams is ChartRendererDrawingAdvancedParams chartAdvParams))
        {
            return;
        }

        // The same renderer is called in more than one pass and showMarkersOfSpread chooses which
        // one draws: with it true the Foreground pass returns and drawing happens in the
        // Background pass, with it false the reverse. Without the tag, Draw runs in every pass it
        // is called for.
        if (chartAdvParams.Tag.TryGetValue(ChartRendererDrawingAdvancedParamsEnum.CurrentDrawingType, out object tagVal))
        {
            var currentDrawing = (ChartToolRendererDrawingType)tagVal;

            if ((currentDrawing == ChartToolRendererDrawingType.Foreground && showMarkersOfSpread)
                || (currentDrawing == ChartToolRendererDrawingType.Background && !showMarkersOfSpread))
            {
                return;
            }
        }

        // Passed by ref to GetSignedSpread below, which only reads it.
        Symbol currentSymbol = chartAdvParams.Symbol;

        // Only cash item series have the screen data and historical aggregation read below; any
        // other main series draws nothing.
        if (currentSymbol == null || !(chartAdvParams.MainPriceRenderer.Series is ChartCashItemSeries))
        {
            return;
        }

        // Read once per call; it picks which of the three conversions in the switch below maps
        // prices to the series' space.
        var cashSeriesDataType = this.chart.cashItemSeriesSettings.DataType;

        // priceScaleRendererRectangle only sizes the clip; every position below comes from the
        // window's client rectangle.
        Rectangle priceScaleRendererRectangle = windowsContainer.mainWindow.PriceScaleRenderer.Rectangle;
        Rectangle windowRectangle = window.ClientRectangle;
        // Start X of tick bid and ask lines if every screen point is a hole; the loop below
        // replaces it with the right edge of the newest real bar.
        var lastRightChartX = windowRectangle.Left + 2;
        var rightChartX = windowRectangle.Right;

        var cashItemSeries = (ChartCashItemSeries)chartAdvParams.MainPriceRenderer.Series;

        // Returning here needs no ResetClip because the clip is set only after this check.
        if (cashItemSeries.ChartScreenData == null)
        {
            return;
        }

        // The clip spans from the window's left edge to the right and bottom of the main window's
        // price scale, so pointers and text may reach into the scale while lines stay within the
        // chart. ResetClip undoes this before Draw returns.
        gr.SetClip(new Rectangle(windowRectangle.Left, windowRectangle.Top, priceScaleRendererRectangle.Right - windowRectangle.Left, priceScaleRendererRectangle.Bottom - windowRectangle.Top));
        // Walks back from the newest screen point, pulling rightChartX left by one XScale
        // (truncated to int) per trailing hole, and stops at the first real bar. Example: Right
        // 800, XScale 10 and two trailing holes give lastRightChartX 780.
        for (var i = cashItemSeries.ChartScreenData.Count - 1; i >= 0; i--)
        {
            if (!cashItemSeries.ChartScreenData[i].Hole)
            {
                lastRightChartX = rightChartX;
                break;
            }

            rightChartX -= (int)window.XScale;
        }

        // Tick aggregation on bid/ask histories gets two markers and bid and ask lines that start
        // at the last bar; other aggregations take the single-marker paths below.
        bool isTick = cashItemSeries.CashItem.historicalData.Aggregation is HistoryAggregationTick;
        // True for every history type except Bid. When true, bid is treated as the top price and
        // ask as the bottom; for Bid history the roles swap.
        bool isNonBasisHistoryType = cashItemSeries.CashItem.historicalData.Aggregation.HistoryType is not HistoryType.Bid;
        // Last and Mark histories show the Last or Mark price as the main marker and line, with
        // bid and ask only as optional lines and labels chosen by the spread type.
        bool isTradingBasedAggr = cashItemSeries.CashItem.historicalData.Aggregation.HistoryType is HistoryType.Last or HistoryType.Mark;

        // Every value starts at 0 and every text empty; if the data type matches none of the
        // switch cases they stay that way.
        double lastAvailablePrice = 0,
               topPriceScreenY = 0,
               bottomAvailablePrice = 0,
               bottomPriceScreenY = 0,
               bidPrice = 0,
               bidPriceScreenY = 0,
               askPrice = 0,
               askPriceScreenY = 0,
               signedSpread = 0,
               signedSpreadScreenY = 0;

        string lastText = string.Empty,
               topPriceText = string.Empty,
               bottomPriceText = string.Empty;

        // Raw symbol quotes; each case below converts them into the series' coordinate space
        // before asking PointsConverter for screen Y.
        this.GetBidAsk(currentSymbol, out var originalBid, out var originalAsk);

        switch (cashSeriesDataType)
        {
            // Absolute: prices go to the converter unchanged and texts use the symbol's own price
            // formatting.
            case ChartCashItemSeriesDataType.Absolute:
                bidPrice = originalBid;
                askPrice = originalAsk;

                bidPriceScreenY = window.PointsConverter.GetScreenY(bidPrice);
                askPriceScreenY = window.PointsConverter.GetScreenY(askPrice);

                // GetSignedSpread returns the symbol's Mark when the history type is Mark and its
                // Last otherwise; the value is that price itself, not a difference of bid and ask.
                signedSpread = this.GetSignedSpread(ref currentSymbol, ref cashItemSeries);
                signedSpreadScreenY = window.PointsConverter.GetScreenY(signedSpread);
                lastText = currentSymbol.FormatPrice(signedSpread, this.chart.Model);
                // With isNonBasisHistoryType true, top is bid and bottom is ask; for Bid history
                // top is ask and bottom is bid. The same choice sets the available prices and
                // screen Ys below.
                topPriceText = isNonBasisHistoryType ? currentSymbol.FormatPrice(bidPrice, this.chart.Model) : currentSymbol.FormatPrice(askPrice, this.chart.Model);
                bottomPriceText = isNonBasisHistoryType ? currentSymbol.FormatPrice(askPrice, this.chart.Model) : currentSymbol.FormatPrice(bidPrice, this.chart.Model);

                // lastAvailablePrice always holds the top price of the pair, and
                // bottomAvailablePrice the bottom one; the NaN checks below test them.
                lastAvailablePrice = isNonBasisHistoryType ? bidPrice : askPrice;
                topPriceScreenY = isNonBasisHistoryType ? bidPriceScreenY : askPriceScreenY;
                bottomAvailablePrice = isNonBasisHistoryType ? askPrice : bidPrice;
                bottomPriceScreenY = isNonBasisHistoryType ? askPriceScreenY : bidPriceScreenY;

                break;
            // Relative: each price passes through relativeDataConverter, and texts show the
            // converted value with two decimals and a percent sign, so 1.5 becomes "1.50%" in the
            // current culture.
            case ChartCashItemSeriesDataType.Relative:
                bidPrice = cashItemSeries.settings.relativeDataConverter.Calculate(originalBid);
                askPrice = cashItemSeries.settings.relativeDataConverter.Calculate(originalAsk);

                bidPriceScreenY = window.PointsConverter.GetScreenY(bidPrice);
                askPriceScreenY = window.PointsConverter.GetScreenY(askPrice);

                signedSpread = cashItemSeries.settings.relativeDataConverter.Calculate(this.GetSignedSpread(ref currentSymbol, ref cashItemSeries));
                signedSpreadScreenY = window.PointsConverter.GetScreenY(signedSpread);
                lastText = $"{signedSpread:f2}%";

                lastAvailablePrice = isNonBasisHistoryType ? bidPrice : askPrice;
                bottomAvailablePrice = isNonBasisHistoryType ? askPrice : bidPrice;

                topPriceText = $"{lastAvailablePrice:f2}%";
                bottomPriceText = $"{bottomAvailablePrice:f2}%";

                topPriceScreenY = isNonBasisHistoryType ? bidPriceScreenY : askPriceScreenY;
                bottomPriceScreenY = isNonBasisHistoryType ? askPriceScreenY : bidPriceScreenY;

                break;
            // Log: prices are converted for positioning, but each text runs through Revert first
            // so labels show prices rather than log values.
            case ChartCashItemSeriesDataType.Log:
                bidPrice = cashItemSeries.settings.logDataConverter.Calculate(originalBid);
                askPrice = cashItemSeries.settings.logDataConverter.Calculate(originalAsk);

                bidPriceScreenY = window.PointsConverter.GetScreenY(bidPrice);
                askPriceScreenY = window.PointsConverter.GetScreenY(askPrice);

                signedSpread = cashItemSeries.settings.logDataConverter.Calculate(this.GetSignedSpread(ref currentSymbol, ref cashItemSeries));
                signedSpreadScreenY = window.PointsConverter.GetScreenY(signedSpread);
                lastText = currentSymbol.FormatPrice(cashItemSeries.settings.logDataConverter.Revert(signedSpread), this.chart.Model);

                lastAvailablePrice = isNonBasisHistoryType ? bidPrice : askPrice;
                bottomAvailablePrice = isNonBasisHistoryType ? askPrice : bidPrice;

                topPriceText = currentSymbol.FormatPrice(cashItemSeries.settings.logDataConverter.Revert(lastAvailablePrice), this.chart.Model);
                bottomPriceText = currentSymbol.FormatPrice(cashItemSeries.settings.logDataConverter.Revert(bottomAvailablePrice), this.chart.Model);

                topPriceScreenY = isNonBasisHistoryType ? bidPriceScreenY : askPriceScreenY;
                bottomPriceScreenY = isNonBasisHistoryType ? askPriceScreenY : bidPriceScreenY;

                break;
        }

        // Every exit after SetClip resets the clip first; a NaN Last or Mark price ends drawing
        // for Last and Mark charts here.
        if (isTradingBasedAggr && double.IsNaN(signedSpread))
        {
            gr.ResetClip();
            return;
        }

        if (!isTradingBasedAggr)
        {
            // For tick charts both top and bottom prices must be numbers; for other charts only
            // the top price is checked.
            if ((isTick && (double.IsNaN(lastAvailablePrice) || double.IsNaN(bottomAvailablePrice))) || double.IsNaN(lastAvailablePrice))
            {
                gr.ResetClip();
                return;
            }
        }

        // price indicator
        if (this.PriceIndicatorDrawingType != ChartPriceIndicatorType.None)
        {
            // With the marker type None every step below is skipped, including spread lines, area
            // and labels, not only the scale markers. Pointers are only added to
            // chartAdvParams.DrawPointers here, not painted.
            if (!isTradingBasedAggr)
            {
                if (isTick)
                {
                    // The top pointer takes the bid brushes and top text, the bottom one the ask
                    // brushes and bottom text. Each Y passes through Round, so a Y of 10 becomes
                    // 27 while 0, negatives and values of 27 or more pass unchanged.
                    chartAdvParams.DrawPointers.Add(new DrawPricePointer(DrawPricePointerTypeEnum.BidAsk, lastAvailablePrice, bidIndicatorBrush, bidIndicatorBorderBrush, topPriceText, null, null, null, (int)Round(topPriceScreenY)));
                    chartAdvParams.DrawPointers.Add(new DrawPricePointer(DrawPricePointerTypeEnum.BidAsk, bottomAvailablePrice, askIndicatorBrush, askIndicatorBorderBrush, bottomPriceText, null, null, null, (int)Round(bottomPriceScreenY)));
                }
                else
                {
                    // Non-tick bid/ask histories show only the top price, with brushes that follow
                    // the top side: bid brushes when bid is on top, ask brushes for Bid history.
                    SolidBrush brush1, brush2;

                    if (isNonBasisHistoryType)
                    {
                        brush1 = bidIndicatorBrush;
                        brush2 = bidIndicatorBorderBrush;
                    }
                    else
                    {
                        brush1 = askIndicatorBrush;
                        brush2 = askIndicatorBorderBrush;
                    }

                    chartAdvParams.DrawPointers.Add(new DrawPricePointer(DrawPricePointerTypeEnum.BidAsk, lastAvailablePrice, brush1, brush2, topPriceText, null, null, null, (int)Round(topPriceScreenY)));
                }
            }
            else
            {
                // Last and Mark charts get a horizontal line at the price, from the left edge for
                // ScaleMarkerWithLine or from the current bar for ScaleMarkerWithLineToCur.
                if (this.PriceIndicatorDrawingType == ChartPriceIndicatorType.ScaleMarkerWithLine || this.PriceIndicatorDrawingType == ChartPriceIndicatorType.ScaleMarkerWithLineToCur)
                {
                    int lineStartX = 0;

                    if (this.PriceIndicatorDrawingType == ChartPriceIndicatorType.ScaleMarkerWithLine)
                    {
                        lineStartX = windowRectangle.Left + 2;
                    }
                    else
                    {
                        // lastRightChartX is the right edge of the newest real bar found by the
                        // loop above; GetCurrentBarXCoordinate steps back from it by one bar
                        // width.
                        lineStartX = this.GetCurrentBarXCoordinate(window, lastRightChartX);
                    }

                    Point spreadLineStart = new(lineStartX, (int)signedSpreadScreenY);
                    Point spreadLineEnd = new(windowRectangle.Right - 1, (int)signedSpreadScreenY);
                    // The line is drawn only if both ends fall inside the client rectangle, so a
                    // price outside the visible range draws no line, and neither does a start X
                    // left of the window, as when the fallback Left + 2 minus a bar width is used.
                    if (windowRectangle.Contains(spreadLineStart) && windowRectangle.Contains(spreadLineEnd))
                    {
                        gr.DrawLine(lastIndicatorPen, spreadLineStart, spreadLineEnd);
                    }
                }

                // The label takes the alignment of the price scale's text, from the chart's
                // ScaleTextAlignment setting.
                var stringFormat = Utils.GetStringFormatFromDataGridViewContentAlignment(chart.priceScaleRendererSettings.ScaleTextAlignment);

                // Unlike the bid and ask pointers, this one gets no Round-adjusted Y; its last two
                // arguments are -1.
                DrawPricePointer pricePointer = new(DrawPricePointerTypeEnum.BidAsk, signedSpread, lastIndicatorBackgroundBrush, lastIndicatorBorderBrush, lastText, null, null, stringFormat, -1, -1);
                if (showAdditionalTextPreferences)
                {
                    // The extra text comes from the chart's main cash item through GetTimeToNext,
                    // not from currentSymbol.
                    pricePointer.AdditionalText = this.chart.MainCashItemSeries.CashItem.GetTimeToNext();
                    pricePointer.AdditionalTextBrush = this.additionalTextBackgroundBrush;
                }

                chartAdvParams.DrawPointers.Add(pricePointer);
            }

            // Tick bid/ask charts: bid and ask lines start at the newest real bar rather than at
            // the window's left edge, and appear only with ScaleMarkerWithLine.
            if (isTick && !isTradingBasedAggr)
            {
                // Each line is skipped when its screen Y is NaN.
                if (this.PriceIndicatorDrawingType == ChartPriceIndicatorType.ScaleMarkerWithLine && !double.IsNaN(bidPriceScreenY))
                {
                    gr.DrawLine(bidIndicatorPen, lastRightChartX, (int)bidPriceScreenY, windowRectangle.Right - 1, (int)bidPriceScreenY);
                }

                if (this.PriceIndicatorDrawingType == ChartPriceIndicatorType.ScaleMarkerWithLine && !double.IsNaN(askPriceScreenY))
                {
                    gr.DrawLine(askIndicatorPen, lastRightChartX, (int)askPriceScreenY, windowRectangle.Right - 1, (int)askPriceScreenY);
                }
            }
            else if (isTradingBasedAggr)
            {
                // Last and Mark charts draw bid and ask lines across the whole width only when the
                // spread type is Lines or LinesWithPrices, whatever the marker line setting.
                if (this.spreadTypeDraw == ChartSpreadType.Lines || this.spreadTypeDraw == ChartSpreadType.LinesWithPrices)
                {
                    if (!double.IsNaN(bidPriceScreenY))
                    {
                        gr.DrawLine(bidIndicatorPen, windowRectangle.Left + 2, (int)bidPriceScreenY, windowRectangle.Right - 1, (int)bidPriceScreenY);
                    }
                }

                if ((this.spreadTypeDraw == ChartSpreadType.Lines || this.spreadTypeDraw == ChartSpreadType.LinesWithPrices) && !double.IsNaN(askPriceScreenY))
                {
                    gr.DrawLine(askIndicatorPen, windowRectangle.Left + 2, (int)askPriceScreenY, windowRectangle.Right - 1, (int)askPriceScreenY);
                }
            }
            else if (isNonBasisHistoryType)
            {
                // Non-tick histories other than Bid: the top (bid) line follows the marker setting
                // and the bottom (ask) line follows the spread type.
                if (this.PriceIndicatorDrawingType == ChartPriceIndicatorType.ScaleMarkerWithLine && !double.IsNaN(topPriceScreenY))
                {
                    gr.DrawLine(bidIndicatorPen, windowRectangle.Left + 2, (int)topPriceScreenY, windowRectangle.Right - 1, (int)topPriceScreenY);
                }

                if ((this.spreadTypeDraw == ChartSpreadType.Lines || this.spreadTypeDraw == ChartSpreadType.LinesWithPrices) && !double.IsNaN(bottomPriceScreenY))
                {
                    gr.DrawLine(askIndicatorPen, windowRectangle.Left + 2, (int)bottomPriceScreenY, windowRectangle.Right - 1, (int)bottomPriceScreenY);
                }
            }
            else
            {
                // Bid history: the roles flip, so the ask line follows the marker setting and the
                // bid line follows the spread type.
                if (this.PriceIndicatorDrawingType == ChartPriceIndicatorType.ScaleMarkerWithLine && !double.IsNaN(askPriceScreenY))
                {
                    gr.DrawLine(askIndicatorPen, windowRectangle.Left + 2, (int)askPriceScreenY, windowRectangle.Right - 1, (int)askPriceScreenY);
                }

                if (this.spreadTypeDraw == ChartSpreadType.Lines || this.spreadTypeDraw == ChartSpreadType.LinesWithPrices)
                {
                    if (!double.IsNaN(bidPriceScreenY))
                    {
                        gr.DrawLine(bidIndicatorPen, windowRectangle.Left + 2, (int)bidPriceScreenY, windowRectangle.Right - 1, (int)bidPriceScreenY);
                    }
                }
            }

            // Area and price labels are drawn for non-tick charts only.
            if (!isTick)
            {
                if (this.spreadTypeDraw == ChartSpreadType.Area)
                {
                    // When the ask Y is below the bid Y, the crossed brush fills from bid down;
                    // otherwise the spread brush fills from ask down, so the rectangle always
                    // starts at the smaller Y. Example: bid Y 100 and ask Y 120 give a crossed
                    // rectangle at Y 100 with height 20; equal Ys give height 0.
                    if (askPriceScreenY > bidPriceScreenY)
                    {
                        gr.FillRectangle(this.crossedSpreadBrush, windowRectangle.Left + 1, (int)bidPriceScreenY, windowRectangle.Width - 1, (int)(askPriceScreenY - bidPriceScreenY));
                    }
                    else
                    {
                        gr.FillRectangle(this.spreadRectagleBrush, windowRectangle.Left + 1, (int)askPriceScreenY, windowRectangle.Width - 1, (int)(bidPriceScreenY - askPriceScreenY));
                    }
                }

                // LinesWithPrices shows labels beside the lines; Price shows the labels alone,
                // since neither line branch above draws for it.
                if (this.spreadTypeDraw == ChartSpreadType.LinesWithPrices || this.spreadTypeDraw == ChartSpreadType.Price)
                {
                    // draw ask text
                    string text = bottomPriceText;
                    // The bottom label is right-aligned by subtracting its measured width from the
                    // right edge. With bid on top it sits above the ask line by the font height
                    // plus 2; for Bid history it sits 2 pixels below the bid line. Example: ask Y
                    // 200 and a font height of 15 put it at Y 183.
                    gr.DrawString(text, this.additionalMarkersFont, isNonBasisHistoryType ? this.askIndicatorBrush : this.bidIndicatorBrush, windowRectangle.Right - gr.MeasureString(text, this.additionalMarkersFont).Width, (int)(isNonBasisHistoryType ? askPriceScreenY : bidPriceScreenY) + (isNonBasisHistoryType ? -(this.additionalMarkersFont.Height + 2) : 2));

                    // draw bid text
                    if (isTradingBasedAggr)
                    {
                        // The top label shows the top marker's text: a price in Absolute and Log
                        // modes, a percent in Relative mode.
                        text = topPriceText;

                        // Mirror of the bottom label: 2 pixels below the bid line when bid is on
                        // top, or the font height plus 2 above the ask line for Bid history. Only
                        // Last and Mark charts get this top label.
                        gr.DrawString(text, this.additionalMarkersFont, isNonBasisHistoryType ? this.bidIndicatorBrush : this.askIndicatorBrush, windowRectangle.Right - gr.MeasureString(text, this.additionalMarkersFont).Width, (int)(isNonBasisHistoryType ? bidPriceScreenY : askPriceScreenY) + (isNonBasisHistoryType ? 2 : -(this.additionalMarkersFont.Height + 2)));
                    }
                }
            }
        }

        // Ends the clip set before the loop; each early return after that point resets it itself.
        gr.ResetClip();
    }

    /// <summary>
    /// Gets current bid and ask for current symbol.
    /// </summary>
    /// <param name="symbol">Current symbol.</param>
    /// <param name="bid">Current bid.</param>
    /// <param name="ask">Current ask.</param>
    protected virtual void GetBidAsk(Symbol symbol, out double bid, out double ask)
    {
        // Being virtual, a derived renderer can replace the quotes that Draw converts and
        // positions; this version reads them straight from the symbol.
        bid = symbol.Bid;
        ask = symbol.Ask;
    }

    /// <summary>
    /// Localization.
    /// </summary>
    public override void Localize()
    {
    }

    /// <summary>
    /// Theme has been changed.
    /// </summary>
    /// <param name="apply">Drawings will be redrawn if yes.</param>
    public override void ThemeChanged(bool apply)
    {
        // Colours are set from the theme on the first call and whenever Utils.ResetLayouts is set.
        // Otherwise the user's colours stay, and the apply argument is not read.
        if (!Utils.ResetLayouts && this.crossedSpreadBrush != null)
        {
            return;
        }

        // Alpha 40 makes the spread area translucent; the additional text colour below uses alpha
        // 160 of the primary text colour.
        this.SpreadIndicatorColor = Color.FromArgb(40, Application.Instance.Themes.SelectedTheme.AccentColor);
        // crossedSpreadBrush is created only here, so it also serves as the first-call marker
        // tested by the guard above.
        this.crossedSpreadBrush = new SolidBrush(Application.Instance.Themes.SelectedTheme.DangerColor);

        // These colour setters use the brushes and pens made by the LineOptions setters, which is
        // why the constructor assigns LineOptions first.
        this.AskIndicatorColor = Application.Instance.Themes.SelectedTheme.SellColor;
        this.AskTextIndicatorColor = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;

        this.BidIndicatorColor = Application.Instance.Themes.SelectedTheme.BuyColor;
        this.BidTextIndicatorColor = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;

        this.LastIndicatorColor = Application.Instance.Themes.SelectedTheme.AccentColor;
        this.LastTextIndicatorColor = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;

        this.AdditionalTextColor = Color.FromArgb(160, Application.Instance.Themes.SelectedTheme.PrimaryTextColor);
    }

    /// <summary>
    /// Disposes of spread renderer resources.
    /// </summary>
    public override void Dispose()
    {
        // After Dispose chart is null, and Draw, Settings and GetCurrentBarXCoordinate all read
        // it, so none of them may run afterwards.
        this.chart = null;
        base.Dispose();
    }

    /// <summary>
    /// Gets renderer indicator settings.
    /// </summary>
    public override IList<SettingItem> Settings
    {
        get
        {
            // The base items are nested in the Spread group together with this renderer's items;
            // the returned list holds that single group only.
            var settings = base.Settings;

            SettingItemSeparatorGroup linesSeparatorGroup = new(loc._(Strings.LinesSeparator, default, Strings.DefaultCategory), 50);

            // Built in display order; None is appended last so it follows ScaleMarkerWithLineToCur
            // when that is present.
            var markerTypeItems = new List<SelectItem>
            {
                new(Strings.ScaleMarker, (int)ChartPriceIndicatorType.ScaleMarker) { Text = loc._(Strings.ScaleMarker, default, Strings.DefaultCategory) },
                new(Strings.ScaleMarkerWithLine, (int)ChartPriceIndicatorType.ScaleMarkerWithLine) { Text = loc._(Strings.ScaleMarkerWithLine, default, Strings.DefaultCategory) },
            };

            // ChartSpreadRendererMarks instances get no ScaleMarkerWithLineToCur choice, here or
            // in the enability list below.
            if (this is not ChartSpreadRendererMarks)
            {
                markerTypeItems.Add(new SelectItem(Strings.ScaleMarkerWithLineToCur, (int)ChartPriceIndicatorType.ScaleMarkerWithLineToCur) { Text = loc._(Strings.ScaleMarkerWithLineToCur, default, Strings.DefaultCategory) });
            }

            markerTypeItems.Add(new SelectItem(Strings.None, (int)ChartPriceIndicatorType.None) { Text = loc._(Strings.None, default, Strings.DefaultCategory) });

            // First throws InvalidOperationException when the current type matches no item, so on
            // ChartSpreadRendererMarks PriceIndicatorDrawingType must not be
            // ScaleMarkerWithLineToCur.
            settings.Add(new SettingItemSelectorLocalized(Strings.Markers, markerTypeItems.First(this.IsPriceLevel), markerTypeItems, 0)
            {
                SortIndex = 10,
                SeparatorGroup = linesSeparatorGroup,
                Text = loc._(Strings.PriceMarkerType, default, Strings.DefaultCategory),
            });

            // Boxed ints of every marker type except None; the additional text option is shown
            // only while Markers holds one of them.
            object[] visibilityConditions = { (int)ChartPriceIndicatorType.ScaleMarker, (int)ChartPriceIndicatorType.ScaleMarkerWithLine, (int)ChartPriceIndicatorType.ScaleMarkerWithLineToCur };
            settings.Add(new SettingItemBoolean(Strings.ShowAdditionalText, this.showAdditionalTextPreferences)
            {
                SortIndex = 11,
                Text = loc._(Strings.ShowAdditionalText1, default, Strings.DefaultCategory),
                SeparatorGroup = linesSeparatorGroup,
                Relation = new SettingItemRelationVisibility(Strings.Markers, visibilityConditions),
            });

            var additionalTextColor = new SettingItemColor(Strings.AdditionalTextColor, this.AdditionalTextColor)
            {
                SortIndex = 11,
                Text = loc._(Strings.Color, default, Strings.DefaultCategory),
                ColorText = loc._(Strings.ColorOfText, default, Strings.DefaultCategory),
                SeparatorGroup = linesSeparatorGroup,
            };
            // Shown only while both conditions hold: a marker type other than None is selected and
            // ShowAdditionalText is ticked.
            additionalTextColor.Relation = new SettingItemRelationVisibility(new Dictionary<string, IEnumerable<object>>
                {
                    { Strings.Markers, visibilityConditions },
                    { Strings.ShowAdditionalText, new object[] { true } },
                }) { MultipleRelationCondition = MultipleRelationCondition.And };
            settings.Add(additionalTextColor);

            // The same marker choices as SelectItem objects rather than ints, used by the
            // enability relations of the spread type and the spread colour.
            List<object> enabilityItemsValue = new() { markerTypeItems.First(x => (ChartPriceIndicatorType)x.Value == ChartPriceIndicatorType.ScaleMarker), markerTypeItems.First(x => (ChartPriceIndicatorType)x.Value == ChartPriceIndicatorType.ScaleMarkerWithLine) };
            if (this is not ChartSpreadRendererMarks)
            {
                enabilityItemsValue.Add(markerTypeItems.First(x => (ChartPriceIndicatorType)x.Value == ChartPriceIndicatorType.ScaleMarkerWithLineToCur));
            }

            var relationPriceSpread = new SettingItemRelationEnability(Strings.Markers, enabilityItemsValue.ToArray());
            // Pair colour items join marker and text colour in one control and are shown only for
            // plain ScaleMarker, as decided by IsVisibilityRelationForMarkerSpread from this
            // renderer's current marker type.
            settings.Add(new SettingItemPairColor(Strings.BidIndicatorColor, new PairColor(this.BidIndicatorColor, this.BidTextIndicatorColor, loc._(Strings.MarkerColor, default, Strings.DefaultCategory), loc._(Strings.ColorOfText, default, Strings.DefaultCategory)), 40)
            {
                Text = loc._(Strings.BidMarkerColor, default, Strings.DefaultCategory),
                SeparatorGroup = linesSeparatorGroup,
                Relation = new SettingItemRelation(new Dictionary<string, IEnumerable<object>> { { Strings.Markers, new List<object>() } }, this.IsVisibilityRelationForMarkerSpread),
            });

            settings.Add(new SettingItemPairColor(Strings.AskIndicatorColor, new PairColor(this.AskIndicatorColor, this.AskTextIndicatorColor, loc._(Strings.MarkerColor, default, Strings.DefaultCategory), loc._(Strings.ColorOfText, default, Strings.DefaultCategory)), 20)
            {
                Text = loc._(Strings.AskMarkerColor, default, Strings.DefaultCategory),
                SeparatorGroup = linesSeparatorGroup,
                Relation = new SettingItemRelation(new Dictionary<string, IEnumerable<object>> { { Strings.Markers, new List<object>() } }, this.IsVisibilityRelationForMarkerSpread),
            });

            settings.Add(new SettingItemPairColor(Strings.LastIndicatorColor, new PairColor(this.LastIndicatorColor, this.LastTextIndicatorColor, loc._(Strings.MarkerColor, default, Strings.DefaultCategory), loc._(Strings.ColorOfText, default, Strings.DefaultCategory)), 30)
            {
                Text = loc._(Strings.LastMarkerColor, default, Strings.DefaultCategory),
                SeparatorGroup = linesSeparatorGroup,
                Relation = new SettingItemRelation(new Dictionary<string, IEnumerable<object>> { { Strings.Markers, new List<object>() } }, this.IsVisibilityRelationForMarkerSpread),
            });

            // Line options and the separate text colours are the counterpart for
            // ScaleMarkerWithLine and ScaleMarkerWithLineToCur, decided by IsVisibilityRelation;
            // for None neither set is shown.
            settings.Add(new SettingItemLineOptions(Strings.AskIndicatorOptions, this.AskLineOptions, 20)
            {
                Text = loc._(Strings.AskLineOptions, default, Strings.DefaultCategory),
                SeparatorGroup = linesSeparatorGroup,
                Relation = new SettingItemRelation(new Dictionary<string, IEnumerable<object>> { { Strings.Markers, new List<object>() } }, this.IsVisibilityRelation),
            });

            settings.Add(new SettingItemColor(Strings.AskTextColor, this.AskTextIndicatorColor, 20)
            {
                ColorText = loc._(Strings.ColorOfText1, default, Strings.DefaultCategory),
                SeparatorGroup = linesSeparatorGroup,
                Text = loc._(Strings.AskTextColorText, default, Strings.DefaultCategory),
                Relation = new SettingItemRelation(new Dictionary<string, IEnumerable<object>> { { Strings.Markers, new List<object>() } }, this.IsVisibilityRelation),
            });

            settings.Add(new SettingItemLineOptions(Strings.LastIndicatorOptions, this.LastLineOptions, 30)
            {
                Text = loc._(Strings.LastLineOptions, default, Strings.DefaultCategory),
                SeparatorGroup = linesSeparatorGroup,
                Relation = new SettingItemRelation(new Dictionary<string, IEnumerable<object>> { { Strings.Markers, new List<object>() } }, this.IsVisibilityRelation),
            });

            settings.Add(new SettingItemColor(Strings.LastTextColor, this.LastTextIndicatorColor, 30)
            {
                ColorText = loc._(Strings.ColorOfText1, default, Strings.DefaultCategory),
                SeparatorGroup = linesSeparatorGroup,
                Text = loc._(Strings.LastTextColorText, default, Strings.DefaultCategory),
                Relation = new SettingItemRelation(new Dictionary<string, IEnumerable<object>> { { Strings.Markers, new List<object>() } }, this.IsVisibilityRelation),
            });

            settings.Add(new SettingItemLineOptions(Strings.BidIndicatorOptions, this.BidLineOptions, 40)
            {
                Text = loc._(Strings.BidLineOptions, default, Strings.DefaultCategory),
                SeparatorGroup = linesSeparatorGroup,
                Relation = new SettingItemRelation(new Dictionary<string, IEnumerable<object>> { { Strings.Markers, new List<object>() } }, this.IsVisibilityRelation),
            });

            settings.Add(new SettingItemColor(Strings.BidTextColor, this.BidTextIndicatorColor, 40)
            {
                ColorText = loc._(Strings.ColorOfText1, default, Strings.DefaultCategory),
                SeparatorGroup = linesSeparatorGroup,
                Text = loc._(Strings.BidTextColorText, default, Strings.DefaultCategory),
                Relation = new SettingItemRelation(new Dictionary<string, IEnumerable<object>> { { Strings.Markers, new List<object>() } }, this.IsVisibilityRelation),
            });

            // The current choice is looked up by value from spreadTypeDraw, so the list order only
            // sets the display order.
            var lineTypeItems = new List<SelectItem>
            {
                new(Strings.None, (int)ChartSpreadType.None) { Text = loc._(Strings.None, default, Strings.DefaultCategory) },
                new(Strings.Area, (int)ChartSpreadType.Area) { Text = loc._(Strings.Area, default, Strings.DefaultCategory) },
                new(Strings.Lines, (int)ChartSpreadType.Lines) { Text = loc._(Strings.Lines, default, Strings.DefaultCategory) },
                new(Strings.LinesWithPrices, (int)ChartSpreadType.LinesWithPrices) { Text = loc._(Strings.LinesWithPrices, default, Strings.DefaultCategory) },
                new(Strings.Price, (int)ChartSpreadType.Price) { Text = loc._(Strings.Price, default, Strings.DefaultCategory) },
            };

            // The spread type is enabled only while a marker type other than None is selected,
            // through relationPriceSpread.
            settings.Add(new SettingItemSelectorLocalized(Strings.Type, SelectItemExtensions.GetItemByValue(lineTypeItems, (int)this.spreadTypeDraw), lineTypeItems, 0)
            {
                SortIndex = 42,
                SeparatorGroup = linesSeparatorGroup,
                Text = loc._(Strings.SpreadType, default, Strings.DefaultCategory),
                Relation = relationPriceSpread,
            });

            // Both keys must match (And): Type must be Area and Markers must be one of the enabled
            // marker types.
            var relationItems = new SettingItemRelationEnability(new Dictionary<string, IEnumerable<object>>
                {
                    [Strings.Type] = new List<object> { lineTypeItems.First(x => (ChartSpreadType)x.Value == ChartSpreadType.Area) },
                    [Strings.Markers] = enabilityItemsValue,
                })
            {
                MultipleRelationCondition = MultipleRelationCondition.And,
            };
            settings.Add(new SettingItemColor(Strings.SpreadIndicatorColor, this.SpreadIndicatorColor, 44)
            {
                SortIndex = 44,
                Relation = relationItems,
                SeparatorGroup = linesSeparatorGroup,
                Text = loc._(Strings.SpreadTextColor, default, Strings.DefaultCategory),
            });

            // On a DomSurfaceChart the pass choice is not offered, so showMarkersOfSpread keeps
            // its current value, false unless the setter changed it.
            if (this.chart is not DomSurfaceChart)
            {
                settings.Add(new SettingItemBoolean(Strings.ShowOnOrderFlowMode, this.showMarkersOfSpread)
                {
                    Text = loc._(Strings.ShowOnOrderFlowMode2, default, Strings.DefaultCategory),
                    SortIndex = 45,
                    SeparatorGroup = linesSeparatorGroup,
                });
            }

            // The setter expects this same shape: one item named Spread whose value is the list of
            // items.
            return new List<SettingItem>() { new SettingItemGroup(Strings.Spread, settings, 0) };
        }

        set
        {
            // Every key is optional and a missing key leaves the current value. Keys are applied
            // in this order, so later ones win where they overlap.
            var valuesHolder = new SettingsHolder(value);

            if (valuesHolder.TryGetValue(Strings.Spread, out var valueGroup))
            {
                // The group value is cast to IList<SettingItem>; any other type there throws
                // InvalidCastException.
                var subValuesHolder = new SettingsHolder((IList<SettingItem>)valueGroup.Value);

                if (subValuesHolder.TryGetValue(Strings.Markers, out var item))
                {
                    // Selector values are SelectItem objects whose Value is the enum's int.
                    this.PriceIndicatorDrawingType = (ChartPriceIndicatorType)((SelectItem)item.Value).Value;
                }

                if (subValuesHolder.TryGetValue(Strings.Type, out item))
                {
                    this.spreadTypeDraw = (ChartSpreadType)((SelectItem)item.Value).Value;
                }

                // Pair colours are applied before the single text colours and the line options, so
                // when both are present the later ones win: BidTextColor replaces Color2, and the
                // colour inside BidIndicatorOptions replaces Color1 because the LineOptions setter
                // recolours brush and pen from it.
                if (subValuesHolder.TryGetValue(Strings.BidIndicatorColor, out item))
                {
                    if (item?.Value is PairColor bidPairColor)
                    {
                        this.BidIndicatorColor = bidPairColor.Color1;
                        this.BidTextIndicatorColor = bidPairColor.Color2;
                    }
                }

                if (subValuesHolder.TryGetValue(Strings.AskIndicatorColor, out item))
                {
                    if (item?.Value is PairColor askPairColor)
                    {
                        this.AskIndicatorColor = askPairColor.Color1;
                        this.AskTextIndicatorColor = askPairColor.Color2;
                    }
                }

                if (subValuesHolder.TryGetValue(Strings.LastIndicatorColor, out item))
                {
                    if (item?.Value is PairColor lastPairColor)
                    {
                        this.LastIndicatorColor = lastPairColor.Color1;
                        this.LastTextIndicatorColor = lastPairColor.Color2;
                    }
                }

                // Direct unboxing: a null or non-Color value throws here, and the remaining keys
                // of the group are not applied.
                if (subValuesHolder.TryGetValue(Strings.SpreadIndicatorColor, out item))
                {
                    this.SpreadIndicatorColor = (Color)item.Value;
                }

                if (subValuesHolder.TryGetValue(Strings.LastTextColor, out item))
                {
                    this.LastTextIndicatorColor = (Color)item.Value;
                }

                // Text colours are read under the AskTextColor and BidTextColor keys that the
                // settings getter writes.
                if (subValuesHolder.TryGetValue(Strings.AskTextColor, out item))
                {
                    this.AskTextIndicatorColor = (Color)item.Value;
                }

                if (subValuesHolder.TryGetValue(Strings.BidTextColor, out item))
                {
                    this.BidTextIndicatorColor = (Color)item.Value;
                }

                // The LineOptions object from the item is stored by reference, and its width,
                // style and colour rebuild the ask brush and pen.
                if (subValuesHolder.TryGetValue(Strings.AskIndicatorOptions, out item))
                {
                    this.AskLineOptions = (LineOptions)item.Value;
                }

                if (subValuesHolder.TryGetValue(Strings.LastIndicatorOptions, out item))
                {
                    this.LastLineOptions = (LineOptions)item.Value;
                }

                if (subValuesHolder.TryGetValue(Strings.BidIndicatorOptions, out item))
                {
                    this.BidLineOptions = (LineOptions)item.Value;
                }

                // A missing key, as on a DomSurfaceChart where the getter leaves it out, keeps the
                // current pass choice.
                if (subValuesHolder.TryGetValue(Strings.ShowOnOrderFlowMode, out item))
                {
                    this.showMarkersOfSpread = (bool)item.Value;
                }

                if (subValuesHolder.TryGetValue(Strings.ShowAdditionalText, out item))
                {
                    this.showAdditionalTextPreferences = (bool)item.Value;
                }

                if (subValuesHolder.TryGetValue(Strings.AdditionalTextColor, out item))
                {
                    this.AdditionalTextColor = (Color)item.Value;
                }
            }
        }
    }

    /// <summary>
    /// Is visibility relation?
    /// </summary>
    /// <param name="pars">Setting item relation parameters.</param>
    /// <returns>Visibility flag.</returns>
    private bool IsVisibilityRelation(SettingItemRelationParameters pars)
    {
        // Returns whether visibility flipped and calls Update only then; the value refresh below
        // runs on every call while the item is visible.
        var changed = false;
        try
        {
            // Reads this renderer's PriceIndicatorDrawingType, which changes only when the
            // Settings setter runs; nothing from pars but DependentItem is read.
            var isVisible = this.PriceIndicatorDrawingType == ChartPriceIndicatorType.ScaleMarkerWithLine || this.PriceIndicatorDrawingType == ChartPriceIndicatorType.ScaleMarkerWithLineToCur;
            changed = isVisible != pars.DependentItem.Visible;
            pars.DependentItem.Visible = isVisible;
            // While visible, the dependent item's value is overwritten with the renderer's current
            // colour on each call.
            if (isVisible)
            {
                if (pars.DependentItem.Name == Strings.BidTextColor)
                {
                    pars.DependentItem.Value = this.BidTextIndicatorColor;
                }

                if (pars.DependentItem.Name == Strings.AskTextColor)
                {
                    pars.DependentItem.Value = this.AskTextIndicatorColor;
                }

                if (pars.DependentItem.Name == Strings.LastTextColor)
                {
                    pars.DependentItem.Value = this.LastTextIndicatorColor;
                }

                // Writes the colour into the item's LineOptions object; a value of another type
                // makes the cast throw, and the catch below logs it.
                if (pars.DependentItem.Name == Strings.LastIndicatorOptions)
                {
                    ((LineOptions)pars.DependentItem.Value).Color = this.LastIndicatorColor;
                }

                if (pars.DependentItem.Name == Strings.AskIndicatorOptions)
                {
                    ((LineOptions)pars.DependentItem.Value).Color = this.AskIndicatorColor;
                }

                if (pars.DependentItem.Name == Strings.BidIndicatorOptions)
                {
                    ((LineOptions)pars.DependentItem.Value).Color = this.BidIndicatorColor;
                }
            }
        }
        catch (Exception e)
        {
            // Errors are logged, not rethrown; changed keeps whatever it held when the exception
            // was raised, so Update may still run.
            Core.Instance.Loggers.Log(e);
        }

        if (changed)
        {
            pars.DependentItem.Update();
        }

        return changed;
    }

    /// <summary>
    /// Is visibility relation?
    /// </summary>
    /// <param name="parameters">Setting item relation parameters.</param>
    /// <returns>Visibility flag.</returns>
    private bool IsVisibilityRelationForMarkerSpread(SettingItemRelationParameters parameters)
    {
        var changed = false;

        try
        {
            // Only plain ScaleMarker shows the pair colour items, the opposite of
            // IsVisibilityRelation; with None both sets are hidden.
            var isVisible = this.PriceIndicatorDrawingType == ChartPriceIndicatorType.ScaleMarker;
            changed = isVisible != parameters.DependentItem.Visible;
            parameters.DependentItem.Visible = isVisible;

            if (isVisible)
            {
                // Both colours of the item's PairColor are reset from the renderer's fields; a
                // value of another type throws and is logged below.
                if (parameters.DependentItem.Name == Strings.LastIndicatorColor)
                {
                    ((PairColor)parameters.DependentItem.Value).Color1 = this.LastIndicatorColor;
                    ((PairColor)parameters.DependentItem.Value).Color2 = this.LastTextIndicatorColor;
                }

                if (parameters.DependentItem.Name == Strings.AskIndicatorColor)
                {
                    ((PairColor)parameters.DependentItem.Value).Color1 = this.AskIndicatorColor;
                    ((PairColor)parameters.DependentItem.Value).Color2 = this.AskTextIndicatorColor;
                }

                if (parameters.DependentItem.Name == Strings.BidIndicatorColor)
                {
                    ((PairColor)parameters.DependentItem.Value).Color1 = this.BidIndicatorColor;
                    ((PairColor)parameters.DependentItem.Value).Color2 = this.BidTextIndicatorColor;
                }
            }
        }
        catch (Exception e)
        {
            Core.Instance.Loggers.Log(e);
        }

        if (changed)
        {
            parameters.DependentItem.Update();
        }

        return changed;
    }

    /// <summary>
    /// Lifts pointer Ys that lie strictly between 0 and textInset up to textInset: Round(10) is 27,
    /// while Round(0), Round(-5) and Round(40) return their input, and NaN fails both comparisons
    /// and passes through.
    /// </summary>
    private static double Round(double val) => val > 0 && val < textInset ? textInset : val;

    /// <summary>
    /// Calculates and returns current bar current cursor position.
    /// </summary>
    /// <param name="window">Window reference.</param>
    /// <param name="leftMarkerLineX">Left coordinate of lines.</param>
    /// <returns>Current cursor position.</returns>
    protected virtual int GetCurrentBarXCoordinate(ChartWindow window, int leftMarkerLineX)
    {
        // Gets the candle body width and the total width of one bar for this window, with cluster
        // mode off.
        ChartMainPriceRenderer.ProcessBarWidth(window, out int candleBodyWidth,  out var totalBodyWidth, clusterMode: false);
        // Steps one bar width left of the given X. Example: leftMarkerLineX 780 and totalBodyWidth
        // 10 give 770.
        var offsetForCurrentIndent = leftMarkerLineX - totalBodyWidth;
        var offsetOfCandle = candleBodyWidth / 2;

        // For Line, DotLine, Area and BarHL drawings the start moves a further half candle body to
        // the left; every other drawing type uses the bar edge.
        var xOffsetBelongCandle = this.chart.mainPriceRenderer.ChartDrawingType switch
        {
            ChartDrawingType.Line => true,
            ChartDrawingType.DotLine => true,
            ChartDrawingType.Area => true,
            ChartDrawingType.BarHL => true,
            _ => false,
        };

        // Continuing the example with candleBodyWidth 7, integer division gives 3, so a Line chart
        // starts at 767 and other types at 770.
        var currentLineCoordinate = xOffsetBelongCandle ? offsetForCurrentIndent - offsetOfCandle : offsetForCurrentIndent;

        return currentLineCoordinate;
    }

    /// <summary>
    /// Gets spread signed value.
    /// </summary>
    /// <param name="currentSymbol">Current symbol.</param>
    /// <param name="cashItemSeries">Cash item series.</param>
    /// <returns>Calculated value.</returns>
    private double GetSignedSpread(ref Symbol currentSymbol, ref ChartCashItemSeries cashItemSeries) =>
        cashItemSeries.CashItem.historicalData.Aggregation.HistoryType is HistoryType.Mark ? currentSymbol.Mark : currentSymbol.Last;

    /// <summary>
    /// Is price level relation?
    /// </summary>
    /// <param name="item">Select item.</param>
    /// <returns>Search result.</returns>
    private bool IsPriceLevel(SelectItem item) => (int)item.Value == (int)this.PriceIndicatorDrawingType;
}
