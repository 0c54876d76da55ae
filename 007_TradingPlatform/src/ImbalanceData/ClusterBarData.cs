/*
 * Pairs one bar's volume analysis data, fixed when the object is built, with a symbol and a UTC
 * time in ticks that only code in the same assembly can change.
 */
using TradingPlatform.BusinessLayer;

namespace ImbalanceData
{
    internal class ClusterBarData
    {
        public Symbol Symbol;

        private readonly VolumeAnalysisData volumeAnalysisData;

        private long utcTimeTicks;

        public VolumeAnalysisData VolumeAnalysisData => volumeAnalysisData;

        public long UtcTimeTicks
        {
            get
            {
                return utcTimeTicks;
            }
            internal set
            {
                utcTimeTicks = value;
            }
        }

        public ClusterBarData(VolumeAnalysisData volumeAnalysisData)
        {
            this.volumeAnalysisData = volumeAnalysisData;
        }
    }
}
