namespace TradingPlatform.BusinessLayer.Utils
{
    public partial class FibonacciLevelOptions
    {
        /// <summary>Where the level allows rays (<see cref="WithLeftRightRays"/>): its line runs on to the window's left edge.</summary>
        public bool IsLeftRayEnabled { get; set; }

        /// <summary>Where the level allows rays (<see cref="WithLeftRightRays"/>): its line runs on to the window's right edge.</summary>
        public bool IsRightRayEnabled { get; set; }
    }
}
