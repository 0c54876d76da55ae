// Chart centre: stand-in for the hidden string holder Rs (the Fibonacci views' titles); its texts are absent,
// so each member returns a marker made from its own name.
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    internal static class Rs
    {
        public const string FibonacciFans = "{Rs.FibonacciFans}";
        public const string FibonacciPhiChannel = "{Rs.FibonacciPhiChannel}";
    }
}
