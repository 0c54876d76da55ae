/*
 * Draws volume profiles for several time ranges against one side of a chart window and exposes
 * their settings. The items are nine periodic ranges, the whole history, a custom range covering
 * the previous local day, and the currently visible bars. The constructor builds the items and
 * then pushes the shared Field, ValueAreaView and WidthPercent into each item's content settings.
 * Draw hands every item that has data to one VolumeProfileRenderer call, then draws the
 * POC/VAH/VAL intersection lines and price pointers, and finally lets items update and moves the
 * visible-range interval. Derived types supply the side-specific position, alignment, label
 * placement and intersection geometry.
 */
using System.Drawing;
using System.Drawing.Drawing2D;

using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Abstractions.Misc;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile;
using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.Prefs.Chart;
using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.Utils;

namespace TradingPlatform.PresentationLayer.Renderers.Chart;

/// <summary>
/// The shared properties below write through to the items in Items at the moment they are set, so
/// an item added to Items later keeps its own values until the property is set again.
/// </summary>
public abstract class ChartSideProfileRenderer : VolumeAnalysisBaseRenderer
{
    private VolumeAnalysisField field;
    /// <summary>
    /// One renderer instance is reused for every frame and receives all items' parameters in a
    /// single DrawVolumeProfile call.
    /// </summary>
    private readonly VolumeProfileRenderer volumeProfileRenderer;

    /// <summary>
    /// Read by DrawProfile and set from the Settings setter; while both are false, no
    /// ProfileIntersectionInfo is created and no intersection lines or pointers are drawn.
    /// </summary>
    protected bool isEnabledPocIntersect;
    protected bool isEnabledVAIntersect;

    /// <summary>
    /// Holds the last value pushed to the items so the getter does not need to read any item.
    /// </summary>
    private VolumeProfileValueAreaView valueAreaView;

    /// <summary>
    /// List order is periodic items, history, custom range, visible range; the drawing order comes
    /// from SortIndex, not from this order.
    /// </summary>
    private readonly List<ChartSideProfileRendererItem> items;

    /// <summary>
    /// The same instance as the last entry of Items, kept separately so its interval can be moved
    /// to match the bars on screen.
    /// </summary>
    private ChartSideProfileRendererChartVisibleRangeItem visibleRangeItem;

    private bool drawShadow;
    /// <summary>
    /// These two flags only gate DrawPointer; the intersection lines themselves depend on
    /// isEnabledPocIntersect and isEnabledVAIntersect.
    /// </summary>
    private bool highlightPoc;
    private bool highlightVa;

    /// <summary>
    /// Label text, color and font for the three intersection lines; all three are disposed in
    /// Dispose.
    /// </summary>
    private VolumeProfileLineLabelInfo pocLabelInfo;
    private readonly VolumeProfileLineLabelInfo vahLabelInfo;
    private readonly VolumeProfileLineLabelInfo valLabelInfo;

    /// <summary>
    /// Inserted into the histogram width caption built by the Settings getter.
    /// </summary>
    protected abstract string Name { get; }

    /// <summary>
    /// Copied into every item's content settings by ApplyDefaultContentSettings, which runs during
    /// base construction, so the override must not rely on derived-class fields.
    /// </summary>
    protected abstract HistogramPosition HistogramPosition { get; }

    /// <summary>
    /// Read in the periodic item initializers and again in ApplyDefaultContentSettings, both during
    /// base construction.
    /// </summary>
    protected abstract LabelPosition DefaultLabelPosition { get; }
    protected abstract NativeAlignment ValueAlignment { get; }

    /// <summary>
    /// The setter writes the new source into every current item's content settings, so all profiles
    /// share one histogram source.
    /// </summary>
    public VolumeAnalysisField Field
    {
        get => field;
        set
        {
            field = value;

            foreach (var item in this.Items)
            {
                item.ContentSettings.Field = value;
            }
        }
    }

    /// <summary>
    /// A custom template takes priority, otherwise the chart model's sessions are used, and the
    /// result is null when neither exists. Items receive a lambda over this property, so they see
    /// template changes without being recreated.
    /// </summary>
    private ISessionsContainer CurrentSessionContainer
    {
        get
        {
            return this.CustomSessionTemplate ?? this.chart?.Model?.SessionsContainer;
        }
    }

    /// <summary>
    /// Assigning the same instance, including null over null, returns early without a reload; any
    /// other change calls Reload(false), which does nothing while the renderer is not Visible.
    /// </summary>
    private CustomSessionsContainer CustomSessionTemplate
    {
        get;
        set
        {
            if (ReferenceEquals(field, value))
            {
                return;
            }
            
            field = value;

            Reload(false);
        }
    }
    
    /// <summary>
    /// The getter reads only the first item and gives 0 when Items is empty. The setter writes to
    /// every item, so the two agree unless one item's setting is changed directly.
    /// </summary>
    public int WidthPercent
    {
        get => this.Items.FirstOrDefault()?.ContentSettings.WidthOfHistogramPercent ?? 0;
        set
        {
            foreach (var item in this.Items)
            {
                item.ContentSettings.WidthOfHistogramPercent = value;
            }
        }
    }

    protected bool HighlightMaxValue { get; set; }

    /// <summary>
    /// As with Field, the setter stores the value and copies it into every item's content settings.
    /// </summary>
    public VolumeProfileValueAreaView ValueAreaView
    {
        get => this.valueAreaView;
        set
        {
            this.valueAreaView = value;
            foreach (var item in this.Items)
            {
                item.ContentSettings.ValueAreaView = value;
            }
        }
    }

    /// <summary>
    /// Exposes the live list; code that adds to it bypasses the property propagation done in the
    /// constructor.
    /// </summary>
    public List<ChartSideProfileRendererItem> Items => this.items;

    /// <summary>
    /// True while any item is loading; an empty list gives false.
    /// </summary>
    public bool IsLoading => this.Items.Any(e => e.IsLoading);

    public override bool StoreSettingsManually => true;

    public bool DrawShadow
    {
        get => drawShadow;
        set => drawShadow = value;
    }

    /// <summary>
    /// The order is required: items must exist before InitializeItems fills it, and the Field,
    /// ValueAreaView and WidthPercent setters only reach items already in the list. Visible starts
    /// false, so Reload does nothing until the renderer is shown. The POC label color is taken from
    /// the theme selected at construction.
    /// </summary>
    public ChartSideProfileRenderer(Chart chart) : base(chart)
    {
        this.Visible = false;
        this.HighlightMaxValue = true;
        this.volumeProfileRenderer = new VolumeProfileRenderer();
        this.items = [];

        InitializeItems();

        this.Field = VolumeAnalysisField.Volume;
        this.ValueAreaView = VolumeProfileValueAreaView.FullView;
        this.WidthPercent = 20;
        this.isEnabledPocIntersect = false;
        this.isEnabledVAIntersect = false;
        this.pocLabelInfo = new VolumeProfileLineLabelInfo(LabelsResourceService.POC, Plugins.Application.Instance.Themes.SelectedTheme.WarningColor, new Font(LoggingResourceService.Arial, 10));
        this.vahLabelInfo = new VolumeProfileLineLabelInfo(LabelsResourceService.VAH, Color.FromArgb(0, 86, 108), new Font(LoggingResourceService.Arial, 10));
        this.valLabelInfo = new VolumeProfileLineLabelInfo(LabelsResourceService.VAL, Color.FromArgb(0, 86, 108), new Font(LoggingResourceService.Arial, 10));
    }

    /// <summary>
    /// Virtual and called from the base constructor, before derived constructors run. An override
    /// that does not call the base must still assign visibleRangeItem, because DrawProfile reads it
    /// through CheckIfVisibleRangeShouldBeUpdated on every frame.
    /// </summary>
    protected virtual void InitializeItems()
    {
        foreach (var item in CreatePeriodicItems(this.chart))
        {
            this.Items.Add(item);
        }

        // The initializer sets only colors and AllowUseScalingFont; ApplyDefaultContentSettings
        // then sets the position, label, visualization and alignment fields, leaving those colors
        // in place.
        var historyVolumeSettings = new VolumeProfileContentSettings(0)
        {
            VolumeColor = Color.FromArgb(0x1B, 0x5E, 0x20),
            TradeColor = Color.FromArgb(0x1B, 0x5E, 0x20),
            DeltaPositiveColor = Color.FromArgb(0x1B, 0x5E, 0x20),
            DeltaNegativeColor = Color.FromArgb(58,154,0),
            AllowUseScalingFont = false
        };

        ApplyDefaultContentSettings(historyVolumeSettings);

        this.Items.Add(new ChartSideProfileRendererChartRangeItem(LabelsResourceService.HistoryVolume, this.chart, false, historyVolumeSettings, this.chart.DateTimeProvider, () => CurrentSessionContainer));

        var visibleContentSettings = new VolumeProfileContentSettings(10);

        ApplyDefaultContentSettings(visibleContentSettings);

        // Local "now" in the selected time zone. For example, in a UTC+2 zone at 01:30 local time,
        // today.Date is local midnight, which converts back to 22:00 UTC on the previous UTC day.
        var today = Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(this.chart.DateTimeProvider.DateTimeUtcNow);
        // Local midnight one day back, converted to UTC; together with currentStart this bounds
        // the previous local calendar day rather than the previous 24 hours.
        var yesterday = Core.Instance.TimeUtils.ConvertFromSelectedTimeZoneToUTC(today.Date.AddDays(-1));

        var currentStart = Core.Instance.TimeUtils.ConvertFromSelectedTimeZoneToUTC(today.Date);

        this.Items.Add(new ChartSideProfileRendererChartCustomRangeItem(LabelsResourceService.HistoryVolumeCustom, this.chart, new Interval<DateTime>(yesterday, currentStart), false, visibleContentSettings, this.chart.DateTimeProvider, () => CurrentSessionContainer));

        // Defaults are applied first, and then only the volume and trade colors are replaced for
        // the visible-range profile.
        var currentViewSettings = new VolumeProfileContentSettings(11);
            
        ApplyDefaultContentSettings(currentViewSettings);

        currentViewSettings.VolumeColor = Color.FromArgb(59, 221, 180);
        currentViewSettings.TradeColor = Color.FromArgb(59, 221, 180);

        // Starts with default DateTime at both ends; CheckIfVisibleRangeShouldBeUpdated or
        // ForceUpdateVisibleRange sets the real bounds from the screen data.
        this.visibleRangeItem = new ChartSideProfileRendererChartVisibleRangeItem(LabelsResourceService.HistoryVolumeCurrent, this.chart, new Interval<DateTime>(default, default), false, currentViewSettings, this.chart.DateTimeProvider, () => CurrentSessionContainer);
        this.Items.Add(this.visibleRangeItem);
    }

    /// <summary>
    /// Items capture a date-time provider at construction, so this must be called after the chart's
    /// DateTimeProvider changes for items to use the new one.
    /// </summary>
    public void SynchronizeDateTimeProvider()
    {
        foreach (var item in this.Items)
        {
            item.UpdateDateTimeProvider(this.chart.DateTimeProvider);
        }
    }
        
    /// <summary>
    /// Nothing is drawn, including the base rendering, unless the renderer is visible, the chart
    /// has a main series and advParams is a ChartRendererDrawingAdvancedParams. The profile then
    /// spans from x = 0 to the window's right edge.
    /// </summary>
    public override void Draw(Graphics gr, ChartWindow window, ChartWindowsContainerBase windowsContainer, object advParams = null)
    {
        if (!this.Visible || this.chart.MainCashItemSeries == null)
        {
            return;
        }
            
        var advancedParams = advParams as ChartRendererDrawingAdvancedParams;
        if (advancedParams == null)
        {
            return;
        }

        base.Draw(gr, window, windowsContainer, advParams);

        if (this.DrawShadow)
        {
            var rect = window.ClientRectangle;
            // Shifted one pixel to the left. The horizontal gradient runs from opaque to fully
            // transparent secondary back color, so the shadow fades out from left to right.
            var shawdowRect = new Rectangle(rect.Left - 1, rect.Top, rect.Width, rect.Height);

            var brush = new LinearGradientBrush(shawdowRect, Color.FromArgb(255, Plugins.Application.Instance.Themes.SelectedTheme.SecondaryBackColor), Color.FromArgb(0, Plugins.Application.Instance.Themes.SelectedTheme.SecondaryBackColor), LinearGradientMode.Horizontal);

            gr.FillRectangle(brush, shawdowRect);
        }

        DrawProfile(gr, window, advancedParams, 0, window.ClientRectangle.Right);
    }

    /// <summary>
    /// Only items with data take part. Each item's footprint gets the same rectangle, which is x0
    /// wide offset, width wide and the full window height, before all of them go to the renderer
    /// together.
    /// </summary>
    protected virtual void DrawProfile(Graphics gr, ChartWindow window, ChartRendererDrawingAdvancedParams advancedParams, float x0, float width)
    {
        var items = this.Items.Where(i => i.HasData).ToList();

        // Negating the comparison sorts by descending SortIndex, for example indices 11, 10, 1
        // reach the renderer in that order.
        items.Sort((a, b) => a.SortIndex.CompareTo(b.SortIndex) * -1);

        var rectangle = new Rectangle((int)x0, 0, (int)width, window.ClientRectangle.Bottom);
        var parameters = new List<VolumeProfileParameters>();

        foreach (var item in items)
        {
            // Each profile is wrapped with its data and the item's TimeLeft expressed in ticks.
            var vpp = new VolumeProfileParameters(item.Data, item.Data.TimeLeft.Ticks);
                
            parameters.Add(vpp);
          
            item.VolumeProfileFootprint.Rectangle = rectangle;
                
            vpp.ProfileFootprints.Add(item.VolumeProfileFootprint);
        }

        // When no item has data the renderer call is skipped, but the update loop and
        // visible-range check below still run.
        if (parameters.Any())
        {
            // Leaves the label on only for the first entry after sorting, that is the highest
            // SortIndex.
            RecalculateLabelsVisibility(parameters);

            ProfileIntersectionInfo intersectionInfo = null;

            // A null ProfileIntersectionInfo is passed when both options are off, so no
            // intersection lines are collected.
            if (this.isEnabledPocIntersect || this.isEnabledVAIntersect)
            {
                intersectionInfo = new ProfileIntersectionInfo();
            }

            var data = new VolumeProfileRendererData(parameters.ToArray(), this.chart.Instrument, window.ClientRectangle, window.PointsConverter)
            {
                CustomStep = this.chart.VolumeAnalysisRenderersSet.GeneralSettings.CustomStep,
                CustomSymbolTickSize = this.chart.Model.CurrentSymbolTickSize,
                FormattedValueProvider = this.chart.FormattedValueProvider, 
                UseMinMaxValuesFromAllProfiles = true,
                XScale = (int)window.XScale,
                Chart = this.chart,
                ProfileIntersectionInfo = intersectionInfo
            };
                
            this.volumeProfileRenderer.DrawVolumeProfile(data, gr);

            // Intersection info is created when either option is on, so lines of the disabled type
            // can still arrive and are filtered here. ProcessIntersectionLine must run first,
            // because the derived type fits the line's geometry to x0 and width before it is
            // drawn. Every line is disposed, drawn or not.
            if (intersectionInfo != null)
            {
                foreach (var intersection in intersectionInfo.Lines)
                {
                    if ((intersection.Type == IntersectionLineTypeState.POC && this.isEnabledPocIntersect) ||
                        ((intersection.Type == IntersectionLineTypeState.VAH || intersection.Type == IntersectionLineTypeState.VAL) && this.isEnabledVAIntersect))
                    {
                        ProcessIntersectionLine(intersection, window, x0, width);

                        DrawIntersectionsLines(gr, intersection);
                                
                        this.DrawPointer(intersection, window, advancedParams);
                    }

                    intersection.Dispose();
                }
            }
        }

        // Only the filtered list is visited, so an item without data is not asked to TryUpdate
        // from here.
        foreach (var item in items)
        {
            if (item.IsUpdateAllowed)
            {
                item.TryUpdate();
            }
        }

        // Runs last, after drawing, so a changed visible interval reloads the visible-range item
        // for later frames.
        CheckIfVisibleRangeShouldBeUpdated();
    }

    protected abstract void ProcessIntersectionLine(IntersectionInfo intersectionInfo, ChartWindow window, float x0, float width);

    /// <summary>
    /// Mutates the first content settings of each footprint. For example, with three parameters,
    /// index 0 gets ShowLabel true and indices 1 and 2 get false. An empty list returns unchanged.
    /// </summary>
    private static void RecalculateLabelsVisibility(List<VolumeProfileParameters> parameters)
    {
        if (parameters.Count < 1)
        {
            return;
        }
            
        if (parameters.Count > 1)
        {
            for (var i = 1; i < parameters.Count; i++)
            {
                parameters[i].ProfileFootprints[0].ContentSettings[0].ShowLabel = false;
            }
        }
            
        parameters[0].ProfileFootprints[0].ContentSettings[0].ShowLabel = true;
    }

    /// <summary>
    /// Lines narrower than one pixel are skipped. A height of exactly 1 is drawn as a single line
    /// at Y, using BorderPen when present and Pen otherwise. Any other height is filled with Brush
    /// and optionally outlined. The label is then drawn at GetLabelStart and the rectangle's top.
    /// </summary>
    protected void DrawIntersectionsLines(Graphics gr, IntersectionInfo intersectionInfo)
    {
        if (intersectionInfo.Rectangle.Width < 1f)
        {
            return;
        }

        if (intersectionInfo.Rectangle.Height == 1f)
        {
            if (intersectionInfo.BorderPen != null)
            {
                gr.DrawLine(intersectionInfo.BorderPen, intersectionInfo.Rectangle.X, intersectionInfo.Rectangle.Y, intersectionInfo.Rectangle.Right, intersectionInfo.Rectangle.Y);
            }
            else
            {
                gr.DrawLine(intersectionInfo.Pen, intersectionInfo.Rectangle.X, intersectionInfo.Rectangle.Y, intersectionInfo.Rectangle.Right, intersectionInfo.Rectangle.Y);
            }
        }
        else
        {
            gr.FillRectangle(intersectionInfo.Brush, intersectionInfo.Rectangle);

            if (intersectionInfo.BorderPen != null)
            {
                // The outline is inset by half the pen width at the top and bottom so the stroke
                // stays inside the band. For example, with pen width 2, top 100 and height 10, the
                // outline rectangle is drawn at top 101 with height 8, so the stroke covers 100 to
                // 102 and 108 to 110.
                gr.DrawRectangle(intersectionInfo.BorderPen, intersectionInfo.Rectangle.Left, intersectionInfo.Rectangle.Top + intersectionInfo.BorderPen.Width / 2, intersectionInfo.Rectangle.Width, intersectionInfo.Rectangle.Height - intersectionInfo.BorderPen.Width);
            }
        }

        var left = GetLabelStart(intersectionInfo.Rectangle);

        if (intersectionInfo.Type == IntersectionLineTypeState.POC && this.pocLabelInfo.Enabled)
        {
            // Bar width is passed as both arguments to pick the label font size.
            DrawLineLabel(gr, this.pocLabelInfo.Brush, this.pocLabelInfo.Text, this.pocLabelInfo.GetFont(this.chart.BarsWidth, this.chart.BarsWidth), left, intersectionInfo.Rectangle.Top);
        }
        else if ((intersectionInfo.Type == IntersectionLineTypeState.VAH && this.vahLabelInfo.Enabled) || (intersectionInfo.Type == IntersectionLineTypeState.VAL && this.valLabelInfo.Enabled))
        {
            if (intersectionInfo.Type == IntersectionLineTypeState.VAH)
            {
                DrawLineLabel(gr, this.vahLabelInfo.Brush, this.vahLabelInfo.Text, this.vahLabelInfo.GetFont(this.chart.BarsWidth, this.chart.BarsWidth), left, intersectionInfo.Rectangle.Top);
            }
            else
            {
                DrawLineLabel(gr, this.valLabelInfo.Brush, this.valLabelInfo.Text, this.valLabelInfo.GetFont(this.chart.BarsWidth, this.chart.BarsWidth), left, intersectionInfo.Rectangle.Top);
            }
        }
    }

    protected abstract void DrawLineLabel(Graphics gr, Brush brush, string text, Font font, float x, float y);

    protected abstract float GetLabelStart(RectangleF rectangle);

    /// <summary>
    /// A pointer is added only when the highlight flag for that line type is on. The brush comes
    /// from Brush or, when that is null, from Pen.Brush, and it must be a SolidBrush or the cast
    /// throws. Values at or beyond the window's min or max Y are rejected by the strict comparison.
    /// </summary>
    protected void DrawPointer(IntersectionInfo intersectionInfo, ChartWindow window, ChartRendererDrawingAdvancedParams advancedParams)
    {
        if ((this.highlightPoc && intersectionInfo.Type == IntersectionLineTypeState.POC) || (this.highlightVa && (intersectionInfo.Type == IntersectionLineTypeState.VAH || intersectionInfo.Type == IntersectionLineTypeState.VAL)))
        {
            var pointer = CreatePricePointer(intersectionInfo.Price, this.chart.mainPriceRenderer.cashSettings.DataType, (SolidBrush)(intersectionInfo.Brush ?? intersectionInfo.Pen.Brush));

            if (pointer.priceValue > window.FminFloatY && pointer.priceValue < window.FmaxFloatY)
            {
                advancedParams.DrawPointers.Add(pointer);
            }
        }
    }

    /// <summary>
    /// The pointer position and text depend on the price axis type. Absolute keeps the price and
    /// formats it with the instrument. Log formats the raw price but converts the position.
    /// Relative converts the position and shows the raw value with two decimals and a percent sign,
    /// for example 1.5 becomes "1.50%". Any other type keeps the raw price and an empty text.
    /// </summary>
    private DrawPricePointer CreatePricePointer(double price, ChartCashItemSeriesDataType dataType, SolidBrush brush)
    {
        double priceValue = price;
        var formattedValue = string.Empty;

        switch (dataType)
        {
            case ChartCashItemSeriesDataType.Absolute:
                // Absolute
                formattedValue = this.chart.Instrument.FormatPrice(price);
                break;
            case ChartCashItemSeriesDataType.Relative:
                // Relative
                priceValue = this.chart.mainPriceRenderer.cashSettings.relativeDataConverter.Calculate(price);
                formattedValue = price.ToString("F2") + "%";
                break;
            case ChartCashItemSeriesDataType.Log:
                // Log
                formattedValue = this.chart.Instrument.FormatPrice(price);
                priceValue = this.chart.mainPriceRenderer.cashSettings.logDataConverter.Calculate(price);
                break;
        }

        return new DrawPricePointer(DrawPricePointerTypeEnum.Indicator, priceValue, brush, null, formattedValue, null, null, null, -1, -1);
    }

    /// <summary>
    /// Runs only while the visible-range item is enabled and screen data exists, and reloads only
    /// when the first bar's time differs from the current From. Scrolling the left edge therefore
    /// reloads, while a new bar appearing at the right with the first bar unchanged does not.
    /// </summary>
    private void CheckIfVisibleRangeShouldBeUpdated()
    {
        // Update visible range areas if needed
        if (this.visibleRangeItem.Enabled
            && this.chart?.MainCashItemSeries?.ChartScreenData is { } screenData)
        {
            var newFrom = screenData.FirstOrDefault()?.DateTimeUTC;
            var newTo = screenData.LastOrDefault()?.DateTimeUTC;
                
            if (newFrom != null && newTo != null)
            {
                if (newFrom.GetValueOrDefault() != this.visibleRangeItem.CurrentInterval.From)
                {
                    this.visibleRangeItem.SetInterval(newFrom.Value, newTo.Value);
                    this.visibleRangeItem.Reload(false);
                }
            }
        }
    }
    
    /// <summary>
    /// Works like CheckIfVisibleRangeShouldBeUpdated but ignores Enabled and the From comparison,
    /// reloading whenever the screen data has both a first and a last bar. It is detached from
    /// chart.OnRangeChanged in Dispose.
    /// </summary>
    private void ForceUpdateVisibleRange()
    {
        if (this.visibleRangeItem != null)
        {
            if (chart?.MainCashItemSeries?.ChartScreenData is { } screenData)
            {
                var newFrom = screenData.FirstOrDefault()?.DateTimeUTC;
                var newTo = screenData.LastOrDefault()?.DateTimeUTC;

                if (newFrom != null && newTo != null)
                {
                        this.visibleRangeItem.SetInterval(newFrom.Value, newTo.Value);
                        this.visibleRangeItem.Reload(false);
                }
            }
        }
    }

    /// <summary>
    /// Detaches the range handler first, then releases the three label infos, and finally lets the
    /// base class dispose.
    /// </summary>
    public override void Dispose()
    {
        this.chart.OnRangeChanged -= this.ForceUpdateVisibleRange;

        this.pocLabelInfo.Dispose();
        this.vahLabelInfo.Dispose();
        this.valLabelInfo.Dispose();

        base.Dispose();
    }

    /// <summary>
    /// Builds nine periodic items, and only the 15-minute one is enabled. The "Prev" items use the
    /// same period with a ShiftedDateTimeProvider shifted by -1, so each covers the period before
    /// the current one. CreateItem reapplies the defaults, so only the colors, POCTextColor and
    /// AllowUseScalingFont from these initializers stay as written here.
    /// </summary>
    private List<ChartSideProfileRendererItem> CreatePeriodicItems(Chart chart)
    {
        var list = new List<ChartSideProfileRendererItem>
        {
            CreateItem(LabelsResourceService._15MinSessions, chart, Period.MIN15, true, new VolumeProfileContentSettings(1)
            {
                VolumeColor = Color.FromArgb(0x1B, 0x5E, 0x20),
                TradeColor = Color.FromArgb(0x1B, 0x5E, 0x20),
                DeltaPositiveColor = Color.FromArgb(0x1B, 0x5E, 0x20),
                DeltaNegativeColor = Color.FromArgb(58, 154, 0),
                POCTextColor = Color.Green,
                AllowLabels = true,
                ShowLabel = true,
                LabelPosition = DefaultLabelPosition,
                AllowUseScalingFont = false
            }, chart.DateTimeProvider, () => CurrentSessionContainer),
            CreateItem(LabelsResourceService._30MinSessions, chart, Period.MIN30, false, new VolumeProfileContentSettings(2)
            {
                VolumeColor = Color.FromArgb(0x82, 0x77, 0x17),
                TradeColor = Color.FromArgb(0x82, 0x77, 0x17),
                DeltaPositiveColor = Color.FromArgb(0x82, 0x77, 0x17),
                DeltaNegativeColor = Color.FromArgb(220, 231, 117),
                POCTextColor = Color.Green,
                AllowLabels = true,
                ShowLabel = true,
                LabelPosition = DefaultLabelPosition,
                AllowUseScalingFont = false
            }, chart.DateTimeProvider, () => CurrentSessionContainer),
            CreateItem(LabelsResourceService._1HourSessions, chart, Period.HOUR1, false, new VolumeProfileContentSettings(3)
            {
                VolumeColor = Color.FromArgb(0xE6, 0x51, 0x00),
                TradeColor = Color.FromArgb(0xE6, 0x51, 0x00),
                DeltaPositiveColor = Color.FromArgb(0xE6, 0x51, 0x00),
                DeltaNegativeColor = Color.FromArgb(0xFF, 0xB7, 0x4D),
                POCTextColor = Color.Green,
                AllowLabels = true,
                ShowLabel = true,
                LabelPosition = DefaultLabelPosition,
                AllowUseScalingFont = false
            }, chart.DateTimeProvider, () => CurrentSessionContainer),
            CreateItem(LabelsResourceService._1DaySessions, chart, Period.DAY1, false, new VolumeProfileContentSettings(4)
            {
                VolumeColor = Color.FromArgb(0xB7, 0x1C, 0x1C),
                TradeColor = Color.FromArgb(0xB7, 0x1C, 0x1C),
                DeltaPositiveColor = Color.FromArgb(0xB7, 0x1C, 0x1C),
                DeltaNegativeColor = Color.FromArgb(0xE5, 0x73, 0x73),
                POCTextColor = Color.Green,
                AllowLabels = true,
                ShowLabel = true,
                LabelPosition = DefaultLabelPosition,
                AllowUseScalingFont = false
            }, chart.DateTimeProvider, () => CurrentSessionContainer),
            CreateItem(LabelsResourceService._1DaySessionsPrev, chart, Period.DAY1, false, new VolumeProfileContentSettings(5)
            {
                VolumeColor = Color.FromArgb(0x88,0x0E,0x4F),
                TradeColor = Color.FromArgb(0x88,0x0E,0x4F),
                DeltaPositiveColor = Color.FromArgb(0x88,0x0E,0x4F),
                DeltaNegativeColor = Color.FromArgb(146, 98, 146),
                POCTextColor = Color.Green,
                AllowLabels = true,
                ShowLabel = true,
                LabelPosition = DefaultLabelPosition,
                AllowUseScalingFont = false
            }, new ShiftedDateTimeProvider(chart.DateTimeProvider, Period.DAY1, -1), () => CurrentSessionContainer),
            CreateItem(LabelsResourceService._1WeekSessions, chart, Period.WEEK1, false, new VolumeProfileContentSettings(6)
            {
                VolumeColor = Color.FromArgb(0x13, 0x1B, 0x66),
                TradeColor = Color.FromArgb(0x13, 0x1B, 0x66),
                DeltaPositiveColor = Color.FromArgb(0x13, 0x1B, 0x66),
                DeltaNegativeColor = Color.FromArgb(0x79, 0x86, 0xcb),
                POCTextColor = Color.Green,
                AllowLabels = true,
                ShowLabel = true,
                LabelPosition = DefaultLabelPosition,
                AllowUseScalingFont = false
            }, chart.DateTimeProvider, () => CurrentSessionContainer),
            CreateItem(LabelsResourceService._1WeekSessionsPrev, chart, Period.WEEK1, false, new VolumeProfileContentSettings(7)
            {
                VolumeColor = Color.FromArgb(0x1B, 0x5E, 0x20),
                TradeColor = Color.FromArgb(0x1B, 0x5E, 0x20),
                DeltaPositiveColor = Color.FromArgb(0x1B, 0x5E, 0x20),
                DeltaNegativeColor = Color.FromArgb(58, 154, 0),
                POCTextColor = Color.Green,
                AllowLabels = true,
                ShowLabel = true,
                LabelPosition = DefaultLabelPosition,
                AllowUseScalingFont = false
            }, new ShiftedDateTimeProvider(chart.DateTimeProvider, Period.WEEK1, -1), () => CurrentSessionContainer),
            CreateItem(LabelsResourceService._1MonthSessions, chart, Period.MONTH1, false, new VolumeProfileContentSettings(8)
            {
                VolumeColor = Color.FromArgb(0x82, 0x77, 0x17),
                TradeColor = Color.FromArgb(0x82, 0x77, 0x17),
                DeltaPositiveColor = Color.FromArgb(0x82, 0x77, 0x17),
                DeltaNegativeColor = Color.FromArgb(220, 231, 117),
                POCTextColor = Color.Green,
                AllowLabels = true,
                ShowLabel = true,
                LabelPosition = DefaultLabelPosition,
                AllowUseScalingFont = false
            }, chart.DateTimeProvider, () => CurrentSessionContainer),
            CreateItem(LabelsResourceService._1MonthSessionsPrev, chart, Period.MONTH1, false, new VolumeProfileContentSettings(9)
            {
                VolumeColor = Color.FromArgb(0xE6, 0x51, 0x00),
                TradeColor = Color.FromArgb(0xE6, 0x51, 0x00),
                DeltaPositiveColor = Color.FromArgb(0xE6, 0x51, 0x00),
                DeltaNegativeColor = Color.FromArgb(0xFF, 0xB7, 0x4D),
                POCTextColor = Color.Green,
                AllowLabels = true,
                ShowLabel = true,
                LabelPosition = DefaultLabelPosition,
                AllowUseScalingFont = false
            }, new ShiftedDateTimeProvider(chart.DateTimeProvider, Period.MONTH1, -1), () => CurrentSessionContainer)
        };

        return list;
    }

    /// <summary>
    /// Applies the side defaults to the settings before wrapping them, so every periodic item
    /// shares the position, visualization and alignment chosen by the derived type.
    /// </summary>
    private ChartPeriodicSideProfileRendererItem CreateItem(string description, Chart chart, Period period, bool enabled, VolumeProfileContentSettings contentSettings, ICurrentDateTimeProvider dateTimeProvider, Func<ISessionsContainer> sessionContainerGetter)
    {
        ApplyDefaultContentSettings(contentSettings);
        return new ChartPeriodicSideProfileRendererItem(description, chart, enabled, period, contentSettings, dateTimeProvider, sessionContainerGetter);
    }

    /// <summary>
    /// Enabled here is the content-settings flag; whether the item itself is enabled is passed
    /// separately to the item constructors.
    /// </summary>
    private void ApplyDefaultContentSettings(VolumeProfileContentSettings volumeProfileContentSettings)
    {
        volumeProfileContentSettings.Position = this.HistogramPosition;
        volumeProfileContentSettings.AllowLabels = true;
        volumeProfileContentSettings.ShowLabel = true;
        volumeProfileContentSettings.LabelPosition = this.DefaultLabelPosition;
        volumeProfileContentSettings.Enabled = true;
        volumeProfileContentSettings.VisualizationMode = VolumeProfileVisualizationMode.Histogram;
        volumeProfileContentSettings.VisualizationFillType = VolumeProfileVisualizationFillType.Solid;
        volumeProfileContentSettings.ShowValue = false;
        volumeProfileContentSettings.ValueAligment = this.ValueAlignment;
    }

    /// <summary>
    /// Does nothing while the renderer is hidden and reloads only enabled items from a snapshot of
    /// the list. The try surrounds the whole loop, so an exception from one item is logged and the
    /// items after it are not reloaded.
    /// </summary>
    public void Reload(bool forceReload)
    {
        try
        {
            if (!this.Visible)
            {
                return;
            }

            foreach (var item in this.Items.Where(i => i.Enabled).ToList())
            {
                item.Reload(forceReload);
            }
        }
        catch (Exception e)
        {
            Core.Instance.Loggers.Log(e);
        }
    }

    /// <summary>
    /// Cancels every item, enabled or not, iterating a snapshot of the list.
    /// </summary>
    public void CancelLoading()
    {
        foreach (var item in this.Items.ToList())
        {
            item.CancelLoading();
        }
    }

    /// <summary>
    /// Builds the settings list on each read: the base settings with a renamed width caption, then
    /// histogram source and session template selectors, each item's settings under a value-area
    /// group, selected entries copied by name from the first item's content settings, and finally
    /// the POC and VA intersection options.
    /// </summary>
    public override IList<SettingItem> Settings
    {
        get
        {
            var result = base.Settings;

            // The caption is changed only when the base Width entry is a
            // SettingItemBooleanSwitcher; otherwise it is left as it is.
            var widthPercentItem = result.GetItemByName(LabelsResourceService.Width) as SettingItemBooleanSwitcher;

            if (widthPercentItem != null)
            {
                widthPercentItem.Text = LabelsResourceService.HistogramWidth + loc._(this.Name, protectionMode: LocalizationProtectionMode.UserDefined);
            }

            var vaFieldsTypes = VolumeProfileUtils.GetLocalizedVAFieldTypes(this.SymbolVolumeType, false, false, true, false);
            var deltaVaFieldsTypes = vaFieldsTypes.FindAll(e => VolumeProfileUtils.DeltaGroup.Contains((VolumeAnalysisField)e.Value));

            var contentSettings = this.Items.FirstOrDefault()?.ContentSettings.Settings;

            var separator = new SettingItemSeparatorGroup(string.Empty, 10);

            result.Add(new SettingItemSelectorLocalized(LabelsResourceService.HistogramSource, new SelectItem(LocalizationKeys.Volume, (int)this.Field), vaFieldsTypes, 0)
            {
                Text = loc._(LabelsResourceService.HistogramSourceColon, protectionMode: LocalizationProtectionMode.UserDefined),
                SeparatorGroup = separator
            });

            // The first entry stands for the chart's own sessions and has a null value. When no
            // template is set, the Id is null and this entry matches; an Id that no longer exists
            // also falls back to it.
            var defaultSessionTemplateItem = new SelectItem(LabelsResourceService.Default, (IComparable)null);
            var customSessionTemplateNames = new List<SelectItem> { defaultSessionTemplateItem };
            customSessionTemplateNames.AddRange(Core.Instance.CustomSessions.Select(e => new SelectItem(e.Name, e.Id)));

            var sessionTemplateName = this.CustomSessionTemplate?.Id;
            var selectedSessionTemplate = customSessionTemplateNames.FirstOrDefault(e => (string) e.Value == sessionTemplateName) ??
                                          customSessionTemplateNames.First();

            result.Add(new SettingItemSelectorLocalized(LabelsResourceService.SessionTemplate, selectedSessionTemplate, customSessionTemplateNames, 0)
            {
                Text = loc._("Session", protectionMode: LocalizationProtectionMode.UserDefined),
                ValueChangingBehavior = SettingItemValueChangingBehavior.NewVersion,
                SeparatorGroup = separator
            });

            var valueAreaAreaSeparator = new SettingItemSeparatorGroup(loc._(LabelsResourceService.ValueArea, protectionMode: LocalizationProtectionMode.UserDefined), 20);
            
            // Every item's settings, from all items, go under the same value-area separator group.
            foreach (var item in this.Items.ToList())
            {
                var itemSettings = item.GetSettings(vaFieldsTypes, deltaVaFieldsTypes);

                foreach (var itemSetting in itemSettings)
                {
                    itemSetting.SeparatorGroup = valueAreaAreaSeparator;
                }

                result.AddRange(itemSettings);
            }
                        
            // Only the listed entries that exist in the first item's settings are appended, in
            // this fixed order.
            if (contentSettings != null)
            {
                var valueItem = contentSettings.GetItemByName(LabelsResourceService.MaxValue);
                if (valueItem != null)
                {
                    result.Add(valueItem);
                }

                var percentOfAvgItem = contentSettings.GetItemByName(LabelsResourceService.Percent);
                if (percentOfAvgItem != null)
                {
                    result.Add(percentOfAvgItem);
                }

                var deltaItem = contentSettings.GetItemByName(LabelsResourceService.Delta);
                if (deltaItem != null)
                {
                    result.Add(deltaItem);
                }

                var buySellRatioItem = contentSettings.GetItemByName(LabelsResourceService.BuySellRatio);
                if (buySellRatioItem != null)
                {
                    result.Add(buySellRatioItem);
                }

                var orderFlowImbalanceItem = contentSettings.GetItemByName(LabelsResourceService.OrderFlowImbalance);
                if (orderFlowImbalanceItem != null)
                {
                    result.Add(orderFlowImbalanceItem);
                }

                var totalElectedTradesRatioItem = contentSettings.GetItemByName(LabelsResourceService.TotalElectedTradesRatio);
                if (totalElectedTradesRatioItem != null)
                {
                    result.Add(totalElectedTradesRatioItem);
                }

                var tradesCountProfileItem = contentSettings.GetItemByName(LabelsResourceService.TradesCountProfile);
                if (tradesCountProfileItem != null)
                {
                    result.Add(tradesCountProfileItem);
                }

                var deltaPercentItem = contentSettings.GetItemByName(LabelsResourceService.DeltaPercent);
                if (deltaPercentItem != null)
                {
                    result.Add(deltaPercentItem);
                }

                var allowDeltaPercentLabelsItem = contentSettings.GetItemByName(LabelsResourceService.DeltaPercentLabels);

                if (allowDeltaPercentLabelsItem != null)
                {
                    result.Add(allowDeltaPercentLabelsItem);
                }

                var showReferenceLineItem = contentSettings.GetItemByName(LabelsResourceService.ReferenceLine);

                if (showReferenceLineItem != null)
                {
                    result.Add(showReferenceLineItem);
                }

                var allowTradesCountLabelsItem = contentSettings.GetItemByName(LabelsResourceService.TradesCountLabels);

                if (allowTradesCountLabelsItem != null)
                {
                    result.Add(allowTradesCountLabelsItem);
                }

                var allowBuySellRatioLabelsItem = contentSettings.GetItemByName(LabelsResourceService.BuySellRatioLabels);

                if (allowBuySellRatioLabelsItem != null)
                {
                    result.Add(allowBuySellRatioLabelsItem);
                }

                var allowOFILabelsItem = contentSettings.GetItemByName(LabelsResourceService.OFILabels);

                if (allowOFILabelsItem != null)
                {
                    result.Add(allowOFILabelsItem);
                }
                        
                var allowTotalElectedTradesRatioLabelsItem = contentSettings.GetItemByName(LabelsResourceService.TotalElectedTradesRatioLabels);

                if (allowTotalElectedTradesRatioLabelsItem != null)
                {
                    result.Add(allowTotalElectedTradesRatioLabelsItem);
                }

                var showValueItem = contentSettings.GetItemByName(LabelsResourceService.ShowValue);

                if (showValueItem != null)
                {
                    result.Add(showValueItem);
                }

                var showLabelItem = contentSettings.GetItemByName(LabelsResourceService.ShowLabel);

                if (showLabelItem != null)
                {
                    result.Add(showLabelItem);
                }

                var labelPositionItem = contentSettings.GetItemByName(LabelsResourceService.LabelPosition);

                if (labelPositionItem != null)
                {
                    result.Add(labelPositionItem);
                }

                var valueAlignmentItem = contentSettings.GetItemByName(LabelsResourceService.ValueAlignment);

                if (valueAlignmentItem != null)
                {
                    result.Add(valueAlignmentItem);
                }
            }

            SettingItemSeparatorGroup separatorGroup = null;

            SettingItemRelation intersectionRelation = null;

            // The POC intersection options take their separator group and visibility relation from
            // the first item's OrderFlowImbalance entry; if it is absent they stay ungrouped and
            // unconditional.
            if (contentSettings.TryGetItemByName(LabelsResourceService.OrderFlowImbalance, out var pocRelationItem))
            {
                separatorGroup = pocRelationItem.SeparatorGroup;
                intersectionRelation = pocRelationItem.Relation;
            }

            result.Add(new SettingItemBoolean(LabelsResourceService.ShowPocIntersection, this.isEnabledPocIntersect)
            {
                Text = loc._(LabelsResourceService.ShowPocIntersectionColon, protectionMode: LocalizationProtectionMode.UserDefined),
                Relation = intersectionRelation,
                SeparatorGroup = separatorGroup
            });

            // Highlight POC and the POC label settings are visible only when the borrowed relation
            // holds and Show POC intersection is on.
            var settingItemMultipleRelation = new SettingItemMultipleRelation(intersectionRelation, new SettingItemRelationVisibility(LabelsResourceService.ShowPocIntersection, true));

            result.Add(new SettingItemBoolean(LabelsResourceService.HighlightPoc, this.highlightPoc)
            {
                Text = loc._(LabelsResourceService.HighlightPocColon, protectionMode: LocalizationProtectionMode.UserDefined),
                Relation = settingItemMultipleRelation,
                SeparatorGroup = separatorGroup
            });
            
            var pocSettings = this.pocLabelInfo.GetSettings(100, settingItemMultipleRelation);

            foreach (var itemSetting in pocSettings)
            {
                itemSetting.SeparatorGroup = separatorGroup;
            }

            result.AddRange(pocSettings);

            separatorGroup = null;
            intersectionRelation = null;
            // The VA options take their group and relation from the DeltaPercentLabels entry in
            // the same way.
            if (contentSettings.TryGetItemByName(LabelsResourceService.DeltaPercentLabels, out var vaRelationItem))
            {
                separatorGroup = vaRelationItem.SeparatorGroup;
                intersectionRelation = vaRelationItem.Relation;
            }

            result.Add(new SettingItemBoolean(LabelsResourceService.ShowVAIntersection, this.isEnabledVAIntersect)
            {
                Text = loc._(LabelsResourceService.ShowVAIntersectionColon, protectionMode: LocalizationProtectionMode.UserDefined),
                Relation = intersectionRelation,
                SeparatorGroup = separatorGroup
            });

            settingItemMultipleRelation = new SettingItemMultipleRelation(intersectionRelation, new SettingItemRelationVisibility(LabelsResourceService.ShowVAIntersection, true));

            result.Add(new SettingItemBoolean(LabelsResourceService.HighlightVa, this.highlightVa)
            {
                Text = loc._(LabelsResourceService.HighlightVaColon, protectionMode: LocalizationProtectionMode.UserDefined),
                Relation = settingItemMultipleRelation,
                SeparatorGroup = separatorGroup
            });

            var vahSettings = this.vahLabelInfo.GetSettings(100, settingItemMultipleRelation);

            foreach (var itemSetting in vahSettings)
            {
                itemSetting.SeparatorGroup = separatorGroup;
            }

            var valSettings = this.valLabelInfo.GetSettings(200, settingItemMultipleRelation);

            foreach (var itemSetting in valSettings)
            {
                itemSetting.SeparatorGroup = separatorGroup;
            }

            result.AddRange(vahSettings);
            
            result.AddRange(valSettings);

            return result;
        }
        // Applies the values in a fixed order: source, session template, value area view, each
        // item's settings, the intersection and highlight flags, the three label infos, and
        // finally the base settings.
        set
        {
            var settingsHolder = new SettingsHolder(value);
            if (settingsHolder.TryGetValue(LabelsResourceService.HistogramSource, out var @field))
            {
                // The stored selector value is unboxed to int before the enum cast.
                this.Field = (VolumeAnalysisField)(int)((SelectItem)@field.Value).Value;
            }

            if (settingsHolder.TryGetValue(LabelsResourceService.SessionTemplate, out var sessionTemplate))
            {
                if (sessionTemplate.Value is SelectItem selectItem)
                {
                    // Looked up by the stored id. A result that is not a CustomSessionsContainer
                    // becomes null, which returns to the chart's sessions. A changed template
                    // reloads immediately, before the items below have applied their new settings.
                    this.CustomSessionTemplate = Core.Instance.CustomSessions[selectItem.Value?.ToString()] as CustomSessionsContainer;
                }
            }

            // The value area view is read from the entry stored under the TradesCountProfile name.
            if (settingsHolder.TryGetValue(LabelsResourceService.TradesCountProfile, out var valueAreaViewItem))
            {
                var selectItem = valueAreaViewItem.Value as SelectItem;

                if (selectItem != null)
                {
                    this.ValueAreaView = (VolumeProfileValueAreaView)selectItem.Value;
                }
            }

            foreach (var item in this.Items.ToList())
            {
                item.ApplySettings(value);
            }

            if (settingsHolder.TryGetValue(LabelsResourceService.ShowPocIntersection, out var showPocItem))
            {
                this.isEnabledPocIntersect = (bool)showPocItem.Value;
            }

            if (settingsHolder.TryGetValue(LabelsResourceService.HighlightPoc, out var highlightPocItem))
            {
                this.highlightPoc = (bool)highlightPocItem.Value;
            }

            this.pocLabelInfo.ApplySettings(value);

            if (settingsHolder.TryGetValue(LabelsResourceService.ShowVAIntersection, out var showVAItem))
            {
                this.isEnabledVAIntersect = (bool)showVAItem.Value;
            }

            if (settingsHolder.TryGetValue(LabelsResourceService.HighlightVa, out var highlightVaItem))
            {
                this.highlightVa = (bool)highlightVaItem.Value;
            }

            this.vahLabelInfo.ApplySettings(value);
            this.valLabelInfo.ApplySettings(value);

            base.Settings = value;
        }
    }
}
