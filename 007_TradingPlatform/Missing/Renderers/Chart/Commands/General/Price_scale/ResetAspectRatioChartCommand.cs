// Chart centre: the price scale menu's "reset aspect ratio" command, written from its caller (absent from the
// repository): the locked proportion is taken again from the current scales on the next draw.
namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General.Price_scale
{
    internal class ResetAspectRatioChartCommand : IChartCommand
    {
        private Chart chart;
        private ChartWindow chartWindow;

        public ResetAspectRatioChartCommand(Chart chart, ChartWindow chartWindow)
        {
            this.chart = chart;
            this.chartWindow = chartWindow;
        }

        // Offered where the lock is (the same rule as the lock command); it does something only while locked.
        public bool Visible => this.chart?.AllowLockAspecRatio ?? false;

        public bool Enabled => this.chart?.LockAspectRatio ?? false;

        public string VisualName => "{ResetAspectRatioChartCommand.VisualName}";

        public void Execute()
        {
            this.chart?.ResetLockAspectRatio();
            this.chart?.RedrawBuffer();
        }

        public void Dispose()
        {
            this.chart = null;
            this.chartWindow = null;
        }
    }
}
