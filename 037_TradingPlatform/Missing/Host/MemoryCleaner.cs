namespace TradingPlatform.PresentationLayer
{
    /// <summary>Frees memory the start-up left behind (run in the background at start).</summary>
    internal static class MemoryCleaner
    {
        public static void Collect()
        {
            GC.Collect();
            GC.WaitForPendingFinalizers();
            GC.Collect();
        }
    }
}
