using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Chart.InfoWindow;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// Contains the main window for the chart, also represents overlays
    /// </summary>
    public partial class ChartWindow : IDisposable, IChartWindow, ILifeless
    {
        //temporarily needed for chart trading drill-down, see via refs where it is getting used
        public bool HeaderVisible;

        //empty space at window bounds
        public int PaddingLeft;
        public int PaddingTop;
        public int PaddingRight;
        public int PaddingBottom;

        /// <summary>
        /// Height of header in pixels, if it's visible
        /// </summary>
        public int HeaderHeight = 30;

        /// <summary>
        /// Height of window header if it is in hidden state
        /// </summary>
        public readonly int HeaderVisibleHeight = 4;

        public int i1;//index of last displayed candle, actualize it via LastValueIndex

        public double XScale;

        /// <summary>
        /// Scaling factor for each unit along the Y-axis.
        /// </summary>
        public double YScale;
        public double FminFloatY;
        public double FmaxFloatY;
        protected double FminYTotal;
        protected double FmaxYTotal;

        /// <summary>
        /// Occupied window area
        /// </summary>
        public Rectangle Rectangle;

        public bool Collapsed;

        public int autoscaleMinDelta = 1;
        public int autoscaleMaxDelta = 1;

        public ChartIndicatorRendererSettings indicatorRendererSettings = new ChartIndicatorRendererSettings();

        public List<ChartBaseRenderer> MainThreadRenderers = new List<ChartBaseRenderer>();//renderers with code running in main thread only
        public List<ChartBaseRenderer> Renderers = new List<ChartBaseRenderer>();

        //filled in super window, contains plate panel, for example
        //renderers are responsible for correct drawing bounds
        public List<ChartBaseRenderer> PaddingRenderers = new List<ChartBaseRenderer>();

        private ChartWindowScaleBehavior scaleBehavior;

        public double HeightKoef { get; set; } = 100.0;
        public bool StickToEnd = true;//stick to ending of series while new candles is added

        public bool Visible = true;
        public ChartPriceScaleRenderer PriceScaleRenderer;//is null for overlays
        public ChartPriceScaleRenderer LeftPriceScaleRenderer;//is null for overlays
        public ChartWindowScaleBehavior ScaleBehavior
        {
            get => scaleBehavior;
            set => scaleBehavior = value;
        }

        private IPointsConverter pointsConverter;
        public IPointsConverter PointsConverter
        {
            get => pointsConverter;
            set => pointsConverter = value;
        }

        /// <summary>
        /// Indicators which may draw data (and to be shown in legend) beyond visible bounds
        /// </summary>
        public ChartIndicatorStorageRenderer IndicatorStorageRenderer;
        public const double SCALE_LIMIT = double.MaxValue;

        public ChartWindowsContainer WindowsContainer;
        private Stack<double> HistoryOfMinMaxForKeepInViewBehavior = new Stack<double>();
        private const int AUTOSCALE_PADDING_YPOINTS = 50;

        private string lastActiveSymbolIdForKeepInViewBehavior;//for KeepInView scaling behavior, need to handle symbol change to reset scale
        public int MarginTop
        {
            get => _marginTop;
            set => _marginTop = value;
        }

        public int MarginBottom
        {
            get => _marginBottom;
            set => _marginBottom = value;
        }

        /// <summary>
        /// Windows overlapping margin of plates (toolbar/maybe something else in future)
        /// </summary>
        public int PlatesYOffset
        {
            get;
            set;
        }

        /// <summary>
        /// Support of non-standart correct placing into panel
        /// </summary>
        /// <param name="windowHeaderRectangle"></param>
        /// <param name="collapserRectangle"></param>
        /// <param name="windowHeaderVisibleRectangle"></param>
        public void GetWindowHeaderRectangle(out Rectangle windowHeaderRectangle, out Rectangle collapserRectangle, out Rectangle windowHeaderVisibleRectangle)
        {
            windowHeaderRectangle = Rectangle.Empty;
            windowHeaderVisibleRectangle = Rectangle.Empty;
            collapserRectangle = Rectangle.Empty;
            if (!HeaderVisible)
                return;

            // The header starts one pixel left of the padding edge when there is left padding, and
            // is one pixel wider than the client area, so it covers the border line.
            windowHeaderRectangle = new Rectangle(Rectangle.X + (PaddingLeft > 0 ? PaddingLeft - 1 : 0), Rectangle.Y,
                ClientRectangle.Width + 1, HeaderHeight);
            windowHeaderVisibleRectangle = new Rectangle(Rectangle.X + (PaddingLeft > 0 ? PaddingLeft - 1 : 0), Rectangle.Y, ClientRectangle.Width + 1, HeaderVisibleHeight);
            collapserRectangle = IsMainWindow ? Rectangle.Empty : new Rectangle(windowHeaderRectangle.Right - 16, windowHeaderRectangle.Y, 16, HeaderHeight);
        }

        public double YScaleFactor => YScale;

        /// <summary>
        /// Number of bars that fit in the client width at the current pixels per bar.
        /// </summary>
        public double LastBarMinPosition => ClientRectangle.Width / XScale;//zero space that we want to see after bar

        /// <summary>The number of bars the window holds at its scale (the chart files name it im).</summary>
        public double im => LastBarMinPosition;

        public Rectangle ClientRectangle => new Rectangle(Rectangle.X + PaddingLeft + shl,
            Rectangle.Y + PaddingTop + shu,
            Rectangle.Width - PaddingLeft - PaddingRight - shl - shr,
            Rectangle.Height - PaddingTop - PaddingBottom - shu - shd);

        /// <summary>
        /// Batch of renderers to await for minmax search
        /// </summary>
        public IEnumerable<ChartBaseRenderer> GetAllRenderers => MainThreadRenderers.Union(Renderers);

        public ChartWindow(ChartPriceScaleRenderer PriceScaleRenderer, ChartPriceScaleRenderer leftPriceScaleRenderer)
        {
            XScale = 4;
            MarginTop = 8;
            MarginBottom = 8;
            this.PriceScaleRenderer = PriceScaleRenderer;
            if (PriceScaleRenderer != null)
                Renderers.Add(PriceScaleRenderer);

            LeftPriceScaleRenderer = leftPriceScaleRenderer;
            if (LeftPriceScaleRenderer != null)
                Renderers.Add(LeftPriceScaleRenderer);
            PaddingLeft = 0;
            PaddingTop = 0;
            PaddingRight = 40;
            PaddingBottom = 0;
            FminFloatY = 0;
            FmaxFloatY = 0;
        }

        /// <summary>
        /// The scales are computed before layout, so layout works with the current range. The
        /// drawing type is then set to Background before any renderer draws.
        /// </summary>
        private void ValidateSettings(object advParams = null)
        {
            CalcScales();
            if (advParams is ChartRendererDrawingAdvancedParams par)
            {
                OnLayout(par.LayoutInfo);
                par.Tag[ChartRendererDrawingAdvancedParamsEnum.CurrentDrawingType] = ChartToolRendererDrawingType.Background;
            }
        }

        /// <summary>
        /// YScale is pixels per price unit. A zero-height range gives 0, not infinity, and screen
        /// conversions must allow for that.
        /// </summary>
        public virtual void CalcScales()
        {
            if (FmaxFloatY == FminFloatY)
                YScale = 0;
            else
                YScale = (ClientRectangle.Height) / (FmaxFloatY - FminFloatY);
            OnValidateCalcScales?.Invoke();
        }

        public event Action OnValidateCalcScales;

        public void CalculateMinMax()//search min and max for Y scale
        {
            try
            {
                // Manual windows keep their range unless AutoFit has requested a single
                // recalculation; the flag is cleared below, so each request fits once.
                if ((ScaleBehavior == ChartWindowScaleBehavior.Manual) && !autoFit)
                    return;
                //autoscale reset check
                if (ScaleBehavior != ChartWindowScaleBehavior.KeepInView)
                {
                    if (HistoryOfMinMaxForKeepInViewBehavior.Count > 0)
                        HistoryOfMinMaxForKeepInViewBehavior.Clear();
                }
                if (autoFit)
                    autoFit = false;

                // These sentinels mean that no renderer gave a range. The range is then left
                // unchanged, so an empty chart keeps its previous scale.
                double min = SCALE_LIMIT;
                var max = double.MinValue;
                double currMin, currMax;
                var overridedBehavior = ScaleBehavior;

                //KeepInView behavior resets for scale when symbol changes
                if ((overridedBehavior == ChartWindowScaleBehavior.KeepInView) && PriceScaleRenderer != null && PriceScaleRenderer.Chart != null && PriceScaleRenderer.Chart.Model.Symbol != null)
                {
                    if (PriceScaleRenderer.Chart.Model.Symbol.Id != lastActiveSymbolIdForKeepInViewBehavior)
                        overridedBehavior = ChartWindowScaleBehavior.Auto;
                    lastActiveSymbolIdForKeepInViewBehavior = PriceScaleRenderer.Chart.Model.Symbol.Id;
                }

                if (overridedBehavior == ChartWindowScaleBehavior.AutoCentered)
                {
                    //center of view will be equal to center of candles
                    var mpr = GetRenderer<ChartMainPriceRenderer>();
                    if (mpr != null) mpr.FindMinMax(out min, out max, this);
                }
                else if (overridedBehavior == ChartWindowScaleBehavior.KeepInView)
                {
                    if (PriceScaleRenderer != null && PriceScaleRenderer.Chart != null)
                    {
                        //mind scroll scale
                        if (PriceScaleRenderer.Chart.MouseState == ChartMouseState.Moving)
                        {
                            // skip relative changes within mouse scroll
                            if (HistoryOfMinMaxForKeepInViewBehavior.Count > 0)
                                HistoryOfMinMaxForKeepInViewBehavior.Clear();
                        }
                        else if (HistoryOfMinMaxForKeepInViewBehavior.Count > 0)
                        {
                            //restore prev state after stopping mouse scroll, keep indicators and other stuff in view
                            double hist = HistoryOfMinMaxForKeepInViewBehavior.Pop();
                            // Each popped step moves the whole range by the same amount, so the
                            // span and the Y scale stay unchanged while the view slides.
                            min = FminFloatY - hist;
                            max = FmaxFloatY - hist;
                            // Another redraw is requested only while steps remain, which drives
                            // the next pop without new data.
                            if (HistoryOfMinMaxForKeepInViewBehavior.Count > 0)
                                PriceScaleRenderer.Chart?.RedrawBuffer();
                        }
                        else
                        {
                            //keep all data in view, including indicators
                            if (i1 >= PriceScaleRenderer.Chart.MainCashItemSeries.Count - 1)//we are not in scroll state
                            {
                                // Only reached when i1 is at or past the last series index, so the
                                // view is not scrolled back; the close of the newest bar is the
                                // value to keep visible.
                                double lastVisibleSerieValue = PriceScaleRenderer.Chart.MainCashItemSeries.CashItem.historicalData[0, SeekOriginHistory.End][PriceType.Close];
                                double visibleMax = FmaxFloatY;
                                double visibleMin = FminFloatY;
                                // The 50-pixel inner band is used only when the client area is
                                // taller than 110 pixels; on shorter windows the whole visible
                                // range is the band, so the band never inverts.
                                if (ClientRectangle.Height > AUTOSCALE_PADDING_YPOINTS * 2 + 10)
                                {
                                    visibleMax = PointsConverter.GetDataY(ClientRectangle.Top + AUTOSCALE_PADDING_YPOINTS);
                                    visibleMin = PointsConverter.GetDataY(ClientRectangle.Bottom - AUTOSCALE_PADDING_YPOINTS);
                                }
                                // Nothing is shifted while the last close stays inside the band,
                                // so indicators and other data keep their current range.
                                if (lastVisibleSerieValue < visibleMin || lastVisibleSerieValue > visibleMax)//outside view?
                                {
                                    //aggregated indicators may be out of visibility
                                    double visibileValueToCenterView = ((visibleMax - visibleMin) / 2) + visibleMin;
                                    double visibleValueShiftToCenterView = visibileValueToCenterView - lastVisibleSerieValue;
                                    double visibleValueShiftScreen = PointsConverter.GetScreenY(visibileValueToCenterView);
                                    double lastValueScreen = PointsConverter.GetScreenY(lastVisibleSerieValue);
                                    double visibleShiftDiff = Math.Abs(visibleValueShiftScreen - lastValueScreen);

                                    double smallShiftLimit = 10;
                                    int minJumpsForSmoothMotion = 20;

                                    // Shifts larger than 10 pixels that need fewer than 20 steps
                                    // are split into steps of roughly 10 screen pixels each. For
                                    // example, a 95-pixel gap gives 9.5 estimated steps, each
                                    // moving by a tenth of the value shift.
                                    double estimatedJumps = visibleShiftDiff / smallShiftLimit;
                                    if (visibleShiftDiff > smallShiftLimit && estimatedJumps < minJumpsForSmoothMotion)
                                    {
                                        //smooth moving of min/max view limits (to avoid fast jumps while scrolling to new serie values, while thinly scrolling in small steps per mouse event)
                                        double shiftHistoryValueStep = visibleValueShiftToCenterView / estimatedJumps;
                                        double historySum = 0;
                                        // The loop keeps pushing equal steps until their sum
                                        // reaches the full shift, so the stack holds about
                                        // ceil(estimatedJumps) entries. Later calls pop one step
                                        // per redraw while the mouse is not moving.
                                        do
                                        {
                                            HistoryOfMinMaxForKeepInViewBehavior.Push(shiftHistoryValueStep);
                                            historySum += Math.Abs(shiftHistoryValueStep);
                                        } while (historySum < Math.Abs(visibleValueShiftToCenterView));

                                        PriceScaleRenderer.Chart?.RedrawBuffer();
                                    }
                                    else
                                    {
                                        //fast scrolling with Mouse Wheel, for example
                                        min = FminFloatY - visibleValueShiftToCenterView;
                                        max = FmaxFloatY - visibleValueShiftToCenterView;
                                    }
                                }

                            }
                        }
                    }
                }
                else
                {
                    //standart behavior - keeps fit to visibility of indicator areas
                    foreach (ChartBaseRenderer renderer in GetAllRenderers)
                        if (renderer.UseInAutoScale && renderer.FindMinMax(out currMin, out currMax, this))
                        {
                            if (currMin < min)
                                min = currMin;
                            if (currMax > max)
                                max = currMax;

                        }
                }
                if (min != SCALE_LIMIT || max != double.MinValue)
                {
                    // A flat range (one price, or a constant indicator) is widened by the delta
                    // fields, 1 by default, so CalcScales never divides by zero.
                    if (min == max)
                    {
                        min = min - autoscaleMinDelta;
                        max = max + autoscaleMaxDelta;
                    }
                    // KeepInView only slides an existing range, so adding padding here would make
                    // the range grow on every call.
                    if (ScaleBehavior != ChartWindowScaleBehavior.KeepInView)
                        AddPaddingY(ref min, ref max);
                    // The Total fields are kept equal to the fitted range, so later panning of
                    // FminFloatY/FmaxFloatY does not lose the fitted bounds.
                    FminYTotal = FminFloatY = min;
                    FmaxYTotal = FmaxFloatY = max;
                }
            }
            catch (Exception exc)
            {
                Core.Instance.Loggers.Log(exc);
            }
        }

        /// <summary>
        /// Widens the range so the margins are percentages of the final height. With min 100, max
        /// 200 and 8% margins, kz is 100 and each side grows by 100*100/92-100, about 8.7, so the
        /// data fills 92% of the height on that side. Margins of 100 or more would divide by zero
        /// or invert the range.
        /// </summary>
        public void AddPaddingY(ref double min, ref double max)
        {
            // An empty or inverted range is returned unchanged.
            if (min >= max) return;
            int marginBottom = MarginBottom;
            int marginTop = MarginTop;
            int shiftScreenY = 0;
            try
            {
                if (IsMainWindow)
                {
                    InfoWindowRenderer iw = GetMainThreadRenderer<InfoWindowRenderer>();
                    if (iw != null && iw.Visible && iw.Docked == InfoWindowDockingType.Top)
                    {
                        shiftScreenY += iw.LastBounds.Height;
                    }
                }
                // A top-docked info window covers part of the chart, so its height as a percentage
                // of the client height becomes the top margin when that is larger. For example, 60
                // px over 300 px gives 20%. Integer division rounds down.
                if (shiftScreenY > 0)
                {
                    int shiftProcent = (shiftScreenY * 100) / ClientRectangle.Height;
                    marginTop = Math.Max(marginTop, shiftProcent);
                }
            }
            catch (Exception exc)
            {
                Core.Instance.Loggers.Log(exc);
            }

            double kz = Math.Abs(max - min);
            min = min - ((kz * 100 / (100 - marginBottom)) - kz);
            max = max + ((kz * 100 / (100 - marginTop)) - kz);
        }

        public virtual void AutoFit(bool reset = false)
        {
            autoFit = true;
        }

        public void Draw(Graphics gr, ChartWindowsContainerBase windowsContainer, object advParams = null)
        {
            ValidateSettings(advParams);
            for (int i = 0; i < Renderers.Count; i++)
            {
                try
                {
                    // A collapsed window still draws its price scales, so the scale column stays
                    // filled while the content is hidden.
                    if (Collapsed && !(Renderers[i] is ChartPriceScaleRenderer))
                        continue;
                    Renderers[i].Draw(gr, this, windowsContainer, advParams);//chart window doesn't crop the space for rendering
                } catch (Exception)
                {

                }
            }

            var par = advParams as ChartRendererDrawingAdvancedParams;
            DrawAllPointers(gr, par);
        }

        /// <summary>
        /// Helper class to support drawing of all specified pointers - time and price-based markers for time and price scales
        /// Pointer - is visual representation of mouse-cursor position for the purposes of rendering the current values of the cursor position on the price and/or time scales
        /// </summary>
        /// <param name="gr"></param>
        protected virtual void DrawAllPointers(Graphics gr, ChartRendererDrawingAdvancedParams par)
        {
            // The pointers are drawn after all renderers, so they stay on top, and the list is
            // cleared once it has been drawn, so each pointer is drawn in one pass only.
            if (par != null && par.DrawPointers!=null)
            {
                // Price and time pointers are sorted by their own comparers before drawing, so
                // overlapping markers are drawn in a fixed order.
                var pricePointers = par.DrawPointers.Where(a => a is DrawPricePointer).Cast<DrawPricePointer>().ToList();
                pricePointers.Sort(new DrawPricePointerComparer());
                var timePointers = par.DrawPointers.Where(a => a is DrawTimePointer).Cast<DrawTimePointer>().ToList();
                timePointers.Sort(new DrawTimePointerComparer());

                //time points are drawn on Time scale - and price points on price-scale
                foreach (var price in pricePointers)
                {
                    ChartUtils.DrawPricePointer(gr, this, price.priceValue,
                        price.backgroundBrush, price.formatPriceValue,
                        price.AdditionalText, price.textBrush, price.DrawPointerTypeEnum,
                        price.Font, price.borderPen, price.StringFormat, 
                        price.yLocation, price.AdditionalTextBrush);
                }

                foreach (var time in timePointers)
                    ChartUtils.DrawTimePointer(gr, this, time.timeValue, time.backgroundBrush, time.formatCurrentValue, time.textBrush,
                        time.Font, time.borderPen, time.StringFormat, time.xLocation);
                par.DrawPointers.Clear();
            }
        }

        public virtual void OnLayout(ChartPriceScaleLayoutInfo info = null)
        {
            ChartPlateRenderer plate = GetMainThreadRenderer<ChartPlateRenderer>();

            if ((plate != null && !plate.IsEmpty) || this is ChartOverlayWindow)
            {
                //header and plate are supposed to be visible - calculating header visibility
                HeaderVisible = true;

                PaddingTop = 0;
            }
            else
            {
                PaddingTop = 0;
                HeaderVisible = false;
            }

            //scales for main window and indicators
            PaddingRight = info != null ? info.PreferredWidthScales : rightScalesShift;
            if (info != null)
                PaddingLeft = info.PreferredWidthScalesLeft;//left scales

            //right position of the external windows is included to Draw method, because the white space of container should be covered
            Rectangle clientRect = ClientRectangle;
            if (PriceScaleRenderer != null)
            {
                // The right scale sits just outside the client area and is 2 px taller than it.
                PriceScaleRenderer.Rectangle =
                    new Rectangle(clientRect.Right, clientRect.Y - PaddingTop, PaddingRight, clientRect.Height + 2);
            }

            if (LeftPriceScaleRenderer != null && info != null)
            {
                if (IsMainWindow)
                {
                    // In the main window, overlays already use the right scale, so the left scale
                    // is shown only for a doubled indicator when there are no overlays.
                    if (info.HasOverlays == false && info.HasDoubledIndicator)
                    {
                        LeftPriceScaleRenderer.Visible = true;
                        LeftPriceScaleRenderer.Rectangle = new Rectangle(0, clientRect.Y - PaddingTop,
                            info.PreferredWidthScalesLeft, clientRect.Height + PaddingTop);
                    }
                    else
                    {
                        //left scaler should be disabled - there will be a double scaling of indicator
                        LeftPriceScaleRenderer.Visible = false;
                    }
                }
                else
                {
                    if (info.HasDoubledIndicator || info.HasOverlays)
                    {
                        //doubled or overlaid indicator scale - on the left side
                        LeftPriceScaleRenderer.Visible = true;
                        LeftPriceScaleRenderer.Rectangle = new Rectangle(0, clientRect.Y - PaddingTop,
                            info.PreferredWidthScalesLeft, clientRect.Height + PaddingTop);
                    }
                    else
                        LeftPriceScaleRenderer.Visible = false;
                }
            }

            if (plate != null && !plate.IsEmpty)
            {
                GetWindowHeaderRectangle(out var windowHeaderRectangle, out var collapserRectangle, out var windowHeaderVisibleRectangle);
                // The collapser width is subtracted, so the plate never covers the collapse
                // button, which is 16 px for non-main windows and 0 for the main window.
                plate.Rectangle = new Rectangle(windowHeaderRectangle.X - 1, windowHeaderRectangle.Y + PlatesYOffset,
                    windowHeaderRectangle.Width - collapserRectangle.Width, plate.LastHeight);
            }

            //space paddings
            ValidatePaddingRenderers();
            //scale
            if (info != null)
                rightScalesShift = info.PreferredWidthScales;
        }

        /// <summary>
        /// Padding renderers shrink the client area. The shifts are reset first because
        /// ClientRectangle already includes them, otherwise they would add up on every layout. With
        /// no padding renderers, the old shifts are kept.
        /// </summary>
        private void ValidatePaddingRenderers()
        {
            if (PaddingRenderers.Count == 0) return;
            shu = 0;shd = 0;shl = 0;shr = 0;
            Rectangle initial = ClientRectangle;
            Rectangle r = ChartWindowDockableContainer.LayoutRenderers(initial, PaddingRenderers);
            shu += initial.Top - r.Top;
            shd += initial.Bottom - r.Bottom;
            shl += initial.Left - r.Left;
            shr += initial.Right - r.Right;
        }

        public virtual NativeContextMenu GetContextMenu(NativeMouseEventArgs e, ChartBase chart)
        {
            NativeContextMenu cm = null;
            foreach (ChartBaseRenderer renderer in GetAllRenderers)
            {
                cm = renderer.GetContextMenu(e, chart);
                if (cm != null)
                    return cm;
            }
            return cm;
        }

        /// <summary>
        /// Memory clearing
        /// </summary>
        public virtual void Dispose()
        {
            IsAlive = false;
            indicatorRendererSettings = null;
            WindowsContainer = null;
            PriceScaleRenderer = null;
            LeftPriceScaleRenderer = null;
            // Renderers are disposed after the renderer references are cleared but before the
            // lists are emptied. Chart tool renderers, apart from trading tools, are skipped
            // because their own tool events dispose them.
            foreach (ChartBaseRenderer renderer in GetAllRenderers)
            {
                if (renderer is ChartToolRenderer && !(renderer is ChartTradingToolsRenderer))
                {
                    continue;//disposed on each tool event - specified in OnReadyChartTool in corresponding renderer
                }
                renderer.Dispose();
            }
            Renderers.Clear();
            MainThreadRenderers.Clear();
            PaddingRenderers.Clear();
        }

        /// <summary>
        /// Adjusting colors to separate thread renderers (adopt for theme)
        /// </summary>
        /// <param name="applyToTable"></param>
        public virtual void ThemeChanged(bool applyToTable)
        {
            foreach (ChartBaseRenderer renderer in GetAllRenderers)
            {
                renderer.ThemeChanged(applyToTable);
            }
        }

        public void Localize()
        {
            foreach (ChartBaseRenderer renderer in GetAllRenderers)
            {
                renderer.Localize();
            }
        }

        /// <summary>
        /// Filter renderers by generic type
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <returns></returns>
        public List<T> GetRenderers<T>() where T : ChartBaseRenderer
        {
            // The type must match exactly, so subclasses of T are not returned.
            return Renderers.Where(a => a.GetType() == typeof(T)).Cast<T>().ToList();
        }

        /// <summary>
        /// Generic type only instance renderer obtaining
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <returns></returns>
        public T GetRenderer<T>() where T : ChartBaseRenderer
        {
            return (T)Renderers.FirstOrDefault(a => a.GetType() == typeof(T));
        }

        /// <summary>
        /// Similar but for main renderers set - which isn't cached to bitmaps
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <returns></returns>
        public T GetMainThreadRenderer<T>() where T : ChartBaseRenderer
        {
            return (T)MainThreadRenderers.FirstOrDefault(a => a.GetType() == typeof(T));
        }

        private static List<int> activeZoomLevels = new List<int> { 1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12, 13, 14, 15, 16, 18, 20, 22, 25, 27, 29, 31, 33, 35, 37, 40, 43, 46, 50, 53, 56, 60, 64, 68, 72, 75, 80, 90, 95, 100, 110, 130, 150, 170, 200, 250, 300, 400, 500, 600, 700, 800, 900, 1000 };
        private static List<int> mainStepsZoomValues = new List<int>(new[] { 1, 2, 3, 4, 6, 8, 12, 16, 25, 50, 75, 100, 150, 200, 250, 300, 400, 500, 600, 700, 800, 900, 1000 });

        public virtual List<int> ActiveZoomLevels => activeZoomLevels;
        public virtual List<int> MainStepsZoomValues => mainStepsZoomValues;

        /// <summary>
        /// Default zooming for chart windows
        /// </summary>
        /// <param name="mainStep"></param>
        public virtual void ZoomIn(bool mainStep)
        {
            if (mainStep)
            {
                // Main steps move to the neighbouring entry of the coarser list. An XScale between
                // entries maps to the entry below it, so zooming in from 5 goes to 6 and zooming
                // out goes to 3.
                int currentIndex = FindBestRatioZoomIndex((int)XScale);
                currentIndex++;
                if (currentIndex < MainStepsZoomValues.Count)
                {
                    CheckAndSetXScale(MainStepsZoomValues[currentIndex]);
                }
            }
            else
            {
                // A fine step does nothing when XScale is not an exact entry of the active levels,
                // because IndexOf returns -1. In that case, zooming out gives -2 and stops, while
                // zooming in goes to the first level.
                int currentIndex = ActiveZoomLevels.IndexOf((int)XScale);
                currentIndex++;
                if (currentIndex < ActiveZoomLevels.Count)
                {
                    CheckAndSetXScale(ActiveZoomLevels[currentIndex]);
                }
            }
        }

        public virtual void ZoomIn(int customXScale)
        {
            if (!ActiveZoomLevels.Contains(customXScale))
                return;
            int currentIndex = ActiveZoomLevels.IndexOf(customXScale);
            currentIndex++;

            if (currentIndex < ActiveZoomLevels.Count)
            {
                CheckAndSetXScale(ActiveZoomLevels[currentIndex]);
            }
        }

        public virtual void ZoomOut(bool mainStep)
        {
            if (mainStep)
            {
                int currentIndex = FindBestRatioZoomIndex((int)XScale);
                currentIndex--;
                if (currentIndex >= 0)
                {
                    CheckAndSetXScale(MainStepsZoomValues[currentIndex]);
                }
            }
            else
            {
                int currentIndex = ActiveZoomLevels.IndexOf((int)XScale);
                currentIndex--;
                if (currentIndex >= 0)
                {
                    CheckAndSetXScale(ActiveZoomLevels[currentIndex]);
                }
            }
        }

        private int FindBestRatioZoomIndex(int xScaleValue)
        {
            // The parameter is not used; the current XScale is read directly. A value below the
            // first main step would give -1, and ZoomIn then moves to the first step.
            int currentIndex = MainStepsZoomValues.IndexOf((int)XScale);
            if (currentIndex == -1)
            {
                currentIndex = 0;
                while ((currentIndex < MainStepsZoomValues.Count) &&
                    (MainStepsZoomValues[currentIndex] < XScale))
                    currentIndex++;
                currentIndex--;
            }

            return currentIndex;
        }

        public virtual void ZoomX(double delta)
        {
        }

        public virtual void ZoomY(double delta)
        {
        }

        public virtual void ZoomToCursor(double delta, Point cursor)
        {
            //Point cursor is screen point to zoom
        }

        public virtual void ZoomToRectangle(Rectangle rect)
        {
            //Rectangle cursor client rectangle to zoom in chart
        }

        /// <summary>
        /// The value is clamped to the level range and then snapped to the nearest level, with ties
        /// going to the lower one. For example, 17 becomes 16 and 19 becomes 18, so XScale is
        /// always a listed level.
        /// </summary>
        public void CheckAndSetXScale(int newXScale)
        {
            if (newXScale > ActiveZoomLevels[ActiveZoomLevels.Count - 1])
                newXScale = ActiveZoomLevels[ActiveZoomLevels.Count - 1];
            if (newXScale < ActiveZoomLevels[0])
                newXScale = ActiveZoomLevels[0];

            if (ActiveZoomLevels.IndexOf(newXScale) == -1)
            {
                int closestIndex = 0;
                int currentMin = Math.Abs(ActiveZoomLevels[0] - newXScale);

                for (int i = 1; i < ActiveZoomLevels.Count; i++)
                {
                    if (Math.Abs(ActiveZoomLevels[i] - newXScale) < currentMin)
                    {
                        currentMin = Math.Abs(ActiveZoomLevels[i] - newXScale);
                        closestIndex = i;
                    }
                }

                newXScale = ActiveZoomLevels[closestIndex];
            }
            XScale = newXScale;
        }

        public virtual bool CanZoomIn => XScale < ActiveZoomLevels[ActiveZoomLevels.Count - 1];

        public virtual bool CanZoomOut => XScale > ActiveZoomLevels[0];

        public void ZoomAll()
        {
            CheckAndSetXScale(ActiveZoomLevels[0]);
        }

        /// <summary>
        /// Special case is LineChartType.CurrentSticky for graph updates on right bound end
        /// </summary>
        /// <param name="serie"></param>
        /// <param name="i"></param>
        /// <returns></returns>
        public virtual bool IsContainX(ChartBaseSeries serie, int i)
        {
            // True for bar indices in the window of width LastBarMinPosition that ends at i1,
            // inclusive of i1.
            return (i1 - LastBarMinPosition < i) && !(i > i1);
        }
        public virtual void SetMinMaxScale(double newFmaxFloatY, double newFminFloatY, ChartSeriesDataConverter converter = null, bool forceSet = false)
        {
            // Values at or beyond double.MaxValue, including infinities, are ignored. A converter
            // may also reject the range when its reverted values overflow.
            if (Math.Abs(newFmaxFloatY) < SCALE_LIMIT && Math.Abs(newFminFloatY) < SCALE_LIMIT)
            {
                //check for double extremity which could not be valid after rendering - Revert method may gives a counter-Max/Min value, which is incorrect for the old scale renderer function PointConverter.CalculateSeriesY
                if (converter != null)
                {
                    if (Math.Abs(converter.Revert(newFmaxFloatY)) > SCALE_LIMIT ||
                        Math.Abs(converter.Revert(newFminFloatY)) > SCALE_LIMIT)
                        return;
                }


                FmaxFloatY = newFmaxFloatY;
                FminFloatY = newFminFloatY;
                CalcScales();
            }
        }

        public virtual void ResetScales(IChartScaler scaler)
        {

        }

        //Moves the view around, for example, of charts.  For use with keyboard shortcuts and mouse tricks.
        public virtual bool MoveX(double delta)
        {
            return false;
        }

        //Moves up and down, i.e. the Y axis, for use with keyboard shortcuts and mouse tricks.
        public virtual bool MoveY(double delta)
        {
            return false;
        }

        public bool IsMainWindow
        {
            get;
            internal set;
        }

        public int WindowNumber => WindowsContainer == null ? -1 : WindowsContainer.Windows.IndexOf(this);

        public IChartWindowCoordinatesConverter CoordinatesConverter => PointsConverter as IChartWindowCoordinatesConverter;
        public bool IsAlive { get; private set; } = true;

        /// <summary>
        /// Padding zero point of scale in screen rectangle of a window, not the any client rectangled or any other
        /// </summary>
        private int shu, shd, shl, shr;
        private int rightScalesShift = 0;
        private int _marginTop;
        private bool autoFit;
        private int _marginBottom;

        /// <summary>
        /// Sets base scale for chart
        /// </summary>
        /// <param name="currentPrice"></param>
        public void CenterViewByPrice(double currentPrice)
        {
            // Centring applies only to Manual scaling and is skipped for the unset 0..0 range. The
            // span stays the same, and only its midpoint moves to the price.
            if (ScaleBehavior != ChartWindowScaleBehavior.Manual || 
                (FmaxFloatY == FminFloatY && FmaxFloatY == 0))
            {
                return;
            }

            double visibileValueToCenterView = ((FmaxFloatY - FminFloatY) / 2) + FminFloatY;
            double visibleValueShiftToCenterView = visibileValueToCenterView - currentPrice;
            double newMinYScale = FminFloatY - visibleValueShiftToCenterView;
            double newMaxYScale = FmaxFloatY - visibleValueShiftToCenterView;

            SetMinMaxScale(newMaxYScale, newMinYScale);
        }
    }
}
