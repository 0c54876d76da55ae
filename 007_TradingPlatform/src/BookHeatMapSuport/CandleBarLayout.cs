/*
 * Plain mutable holder for one candle bar's layout, with three flags and six float positions, no
 * logic, and values set and read by callers.
 */
namespace BookHeatMapSuport
{
    internal class CandleBarLayout
    {
        public bool FallenBar { get; set; }
        public bool GownBar { get; set; }
        public bool WickBar { get; set; }
        public float barX { get; set; }
        public float candleZoneX { get; set; }
        public float y { get; set; }
        public float y1 { get; set; }
        public float HighY { get; set; }
        public float LowY { get; set; }
    }
}
