namespace TradingPlatform.BusinessLayer.Chart
{
    public partial interface IChartWindow
    {
        /// <summary>The window's place among its chart's windows (0: the main window); -1 where it has none (the
        /// tools renderer shows a drawing only in its own window).</summary>
        int WindowNumber => -1;
    }
}
