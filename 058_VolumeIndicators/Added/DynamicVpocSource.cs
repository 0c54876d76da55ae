namespace VolumeIndicators
{
    /// <summary>
    /// One tick fed to the Dynamic VPOC profile: its price and volume, the index of the chart bar it belongs to
    /// (counted from the oldest bar) and its time in UTC ticks.
    /// </summary>
    public class DynamicVpocSource
    {
        public double Price { get; set; }
        public double Volume { get; set; }
        public int ChartIndex { get; set; }
        public long Time { get; set; }
    }
}
