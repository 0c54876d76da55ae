// Chart centre: the TPA strategy's setting names and texts the tool reads and writes (held hidden in the
// absent strategy): markers made from their own names.
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public partial class TPAStrategyDataCacheTool
    {
        private const string strSymbol = "{TPAStrategy.strSymbol}";
        private const string strAccount = "{TPAStrategy.strAccount}";
        private const string strTimeFrame = "{TPAStrategy.strTimeFrame}";
        private const string strLocalMin = "{TPAStrategy.strLocalMin}";
        private const string strLocalMax = "{TPAStrategy.strLocalMax}";
        private const string strMinStop = "{TPAStrategy.strMinStop}";
        private const string strTPRatio = "{TPAStrategy.strTPRatio}";
        private const string strShowRightLabel = "{TPAStrategy.strShowRightLabel}";
        private const string strConfirmRun = "{TPAStrategy.strConfirmRun}";
        private const string strConfirmRunText = "{TPAStrategy.strConfirmRunText}";
        private const string strConfirmStop = "{TPAStrategy.strConfirmStop}";
        private const string strConfirmStopText = "{TPAStrategy.strConfirmStopText}";
    }
}
