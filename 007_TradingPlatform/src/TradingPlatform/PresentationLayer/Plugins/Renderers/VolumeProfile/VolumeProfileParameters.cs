/*
 * Carries the volume analysis data, an initially empty list of footprints to draw, and an optional
 * time value set at construction.
 */
namespace TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile
{
    using System.Collections.Generic;
    using TradingPlatform.BusinessLayer;

    public class VolumeProfileParameters
    {
        public VolumeAnalysisData VolumeAnalysisData { get; private set; }
        public List<VolumeProfileFootprint> ProfileFootprints { get; private set; }

        /// <summary>
        /// Null unless a time is passed to the constructor.
        /// </summary>
        internal long? Time { get; private set; }

        public VolumeProfileParameters(VolumeAnalysisData volumeAnalysisData, long? time = null)
        {
            this.VolumeAnalysisData = volumeAnalysisData;
            this.ProfileFootprints = new List<VolumeProfileFootprint>();
            this.Time = time;
        }
    }
}
