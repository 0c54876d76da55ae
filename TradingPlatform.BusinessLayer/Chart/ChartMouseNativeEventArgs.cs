using TradingPlatform.BusinessLayer.Native;

namespace TradingPlatform.BusinessLayer.Chart;

/// <summary>
/// A mouse action over a chart: the host's mouse arguments together with the chart and the window (pane) under the
/// cursor (null where no pane is under it). Handlers ask for a redraw or for the mouse capture through the flags.
/// </summary>
public class ChartMouseNativeEventArgs : NativeMouseEventArgs
{
    public IChart Chart { get; }
    public IChartWindow Window { get; }

    /// <summary>Set by a handler whose action changed what the chart shows.</summary>
    public bool NeedRedraw { get; set; }

    /// <summary>Set by a handler that keeps following the mouse (dragging) after the button went down.</summary>
    public bool NeedMouseCapture { get; set; }

    public ChartMouseNativeEventArgs(IChart chart, IChartWindow window, NativeMouseEventArgs e)
        : base(e.Button, e.Clicks, e.X, e.Y, e.Delta)
    {
        this.Chart = chart;
        this.Window = window;
        this.Handled = e.Handled;
    }
}
