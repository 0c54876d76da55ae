/*
 * Lets the user pick a chart bar with the left mouse button and reports that bar's start and end
 * time. A mouse down turns the click X into a time and then into a bar index. Assigning
 * SelectedBarIdx calls UpdateData, which reads the bar's times from the chart's main series and
 * raises SelectedBarChanged. Draw reads the same index and fills a full-height strip at that bar,
 * but only when cached screen data exists for the bar. The renderer starts hidden, and nothing is
 * selected or drawn until Visible and AllowBarSelection are both set.
 */
using System;
using System.Drawing;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.PresentationLayer.Renderers.Chart;

/// <summary>
/// Select a bar on a chart by user
/// Outputs selected chart data
/// </summary>
public class EvnorixChartBarSelectorRenderer : ChartBaseRenderer
{
    public BarSelectorSettings settings;

    /// <summary>
    /// False by default, so mouse downs select nothing until the property is switched on.
    /// </summary>
    bool allowBarSelection;

	/// <summary>
	/// Indicates if it is possible to select new bar by mouse downs.
	/// </summary>
	public bool AllowBarSelection
    {
        get
        {
            return allowBarSelection;
        }
        set
        {
            this.allowBarSelection = value;
        }
    }

    public TimeSpan maxBarTimeToSelect;


	/// <summary>
	/// Index of a selected bar.
	/// </summary>
	int selectedBarIdx = 0;
	/// <summary>
	/// The setter always calls UpdateData, so any assignment raises SelectedBarChanged, even one
	/// with an unchanged index, as long as a main series exists and the index is not -1.
	/// </summary>
	public int SelectedBarIdx
    {
        get
        {
            return selectedBarIdx;
        }
        set
        {
            selectedBarIdx = value;
            UpdateData();
        }
    }

    Chart? chart;

    /// <summary>
    /// GetTime fills the bar's start and end as tick counts, and both are read as UTC. No event is
    /// raised when the chart or its main series is null, or when the index is -1.
    /// </summary>
    public void UpdateData()
    {
        ChartCashItemSeries? ser = chart?.MainCashItemSeries;
        if (ser != null && SelectedBarIdx != -1)
        {
            long t1 = 0;
            long t2 = 0;

            ser.GetTime(selectedBarIdx, ref t1, ref t2);

            NotifySelectedBarChanged(new DateTime(t1, DateTimeKind.Utc), new DateTime(t2, DateTimeKind.Utc));
        }
    }

    /// <summary>
    /// A private backing delegate with custom add and remove accessors, so outside code can
    /// subscribe but only this class can raise the event.
    /// </summary>
    event Action<DateTime, DateTime>? selectedBarChanged;
	/// <summary>
	/// Called when a selected bar has changed.
	/// </summary>
	public event Action<DateTime, DateTime> SelectedBarChanged
	{
		add { selectedBarChanged += value; }
		remove { selectedBarChanged -= value; }
	}
	void NotifySelectedBarChanged(DateTime dt1, DateTime dt2)
    {
        selectedBarChanged?.Invoke(dt1, dt2);
    }


	static readonly double SelectionTriangleHalfHeightInInches = 2.5; 
    #region Constructors and settings

    public EvnorixChartBarSelectorRenderer(BarSelectorSettings settings, Chart chart)
    {
        this.chart = chart;
        this.settings = settings;
        Visible = false;
        this.maxBarTimeToSelect = TimeSpan.FromDays(1.0);
    }

    #endregion Constructors

    #region ProcessMouse...
    /// <summary>
    /// Returns the bar's high and low as whole-pixel screen Ys taken from the series' cached screen
    /// data. It returns false with outputs 0 for a negative index or a missing series or cash item,
    /// and false with outputs -1 when no cache entry matches the bar.
    /// </summary>
    static bool GetBarHighLowBarY(IPointsConverter pty, int barIdx, ChartCashItemSeries ser, out double vl, out double vh)
    {
        if (barIdx < 0 || ser == null || ser.CashItem == null)
        {
            vl = vh = 0;
            return false;
        }

        ChartCashItemSeriesCacheScreenData? cd = null;
        int inter_idx = ser.GetIndex(barIdx, ChartCashItemSeriesGetIndexType.Exactly);
        // The loop does not stop at a match, so when several entries share the interval index, the
        // one at the lowest position wins.
        for (int i = ser.ChartScreenData.Count - 1; i >= 0; i--)
        {
            if (ser.ChartScreenData[i].BaseIntervalIndex == inter_idx)
            {
                cd = ser.ChartScreenData[i];
            }
        }

        if (cd == null)
        {
            vl = -1;
            vh = -1;
            return false;
        }

        double low = cd.Low;
        double high = cd.High;

        double maxy = (int)pty.GetScreenY(high);
        double miny = (int)pty.GetScreenY(low);

        vl = maxy;
        vh = miny;
        return true;
    }
    #endregion ProcessMouse...


    #region Drawing functions
    /// <summary>
    /// Only a left click inside the window's client area picks a bar. A fractional bar index is
    /// truncated, so 12.7 selects bar 12.
    /// </summary>
    public override bool ProcessMouseDown(ChartMouseNativeEventArgs e)
    {
        if (!Visible || !AllowBarSelection || e.Button != NativeMouseButtons.Left || e.Window == null ||
            e.Window.CoordinatesConverter == null || !e.Window.ClientRectangle.Contains(e.X, e.Y))
        {
            return base.ProcessMouseMove(e);
        }

        DateTime t = e.Window.CoordinatesConverter.GetTime(e.X);
        double bidx = e.Window.CoordinatesConverter.GetBarIndex(t);

        SelectedBarIdx = (int)bidx;

        return base.ProcessMouseDown(e);
    }

    public override void Draw(Graphics gr, ChartWindow window, ChartWindowsContainerBase windowsContainer, object? advParams = null)
    {
        if (!Visible || SelectedBarIdx == -1)
        {
            return;
        }
        
        // Null parameters skip drawing, but a non-null object of another type makes this cast
        // throw.
        ChartRendererDrawingAdvancedParams? adv_params = (ChartRendererDrawingAdvancedParams?)advParams;
        if (adv_params == null)
        {
            return;
        }

        // Clipping keeps the highlight inside this window, and resetting it afterwards leaves
        // later drawing unclipped.
        gr.SetClip(window.ClientRectangle);

        ChartCashItemSeries ser = adv_params.EvnorixChart.MainCashItemSeries;

        DrawSmallSizeSelectionBar(gr, window, selectedBarIdx, ser, settings.brusSmallSizeSelectionBar);
        
        gr.ResetClip();
    }

    void DrawSmallSizeSelectionBar(Graphics gr, ChartWindow window, int barIdx, ChartCashItemSeries ser, Brush brush)
    {
        if (barIdx < 0 || ser == null)
            return;

        double low = 0;
        double high = 0;

        // The high and low only confirm that the bar has screen data, since the strip always spans
        // the whole window height.
        if (!GetBarHighLowBarY(window.PointsConverter, barIdx, ser, out low, out high))
        {
            return;
        }

        int candleBarWidthLeft;
        int candleBarWidthRight;
        ChartMainPriceRenderer.ProcessBarWidth(window, out candleBarWidthLeft, out candleBarWidthRight, false);

        // The strip starts at the bar's screen X and is left + 2 × right pixels wide. With left 3
        // and right 4 that is 11 pixels.
        Rectangle rect = new Rectangle((int)window.PointsConverter.GetScreenX(barIdx), 0, candleBarWidthLeft + 2 * candleBarWidthRight, window.ClientRectangle.Height);
        gr.FillRectangle(brush, rect);
    }


    #endregion Drawing functions
}
