/*
 * Precomputes coarser copies of one VolumeAnalysisData so a caller can choose a detail level
 * without aggregating again. The constructor keeps the source as the 1X level and builds snapshots
 * aggregated at 10, 100 and 1000 times step. GetForLevel returns one of these four according to
 * thresholds.
 */
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    internal class VolumeAnalysisAggregationLevels
	{
		private VolumeAnalysisData agregate1X;
		private VolumeAnalysisData agregate10X;
		private VolumeAnalysisData agregate100X;
		private VolumeAnalysisData agregate1000X;
		public VolumeAnalysisData Agregate1X
		{
			get
			{
				return agregate1X;
			}
			set
			{
				agregate1X = value;
			}
		}
		public VolumeAnalysisData Agregate10X
		{
			get
			{
				return agregate10X;
			}
			set
			{
				agregate10X = value;
			}
		}
		public VolumeAnalysisData Agregate100X
		{
			get
			{
				return agregate100X;
			}
			set
			{
				agregate100X = value;
			}
		}
		public VolumeAnalysisData Agregate1000X
		{
			get
			{
				return agregate1000X;
			}
			set
			{
				agregate1000X = value;
			}
		}
		public VolumeAnalysisAggregationLevels(VolumeAnalysisData data, double step)
		{
			Agregate1X = data;
			// With step 0.25 the snapshots use 2.5, 25 and 250. data must not be null, since
			// CreateAggregatedSnapshot is called on it.
			Agregate10X = data.CreateAggregatedSnapshot(10.0 * step);
			Agregate100X = data.CreateAggregatedSnapshot(100.0 * step);
			Agregate1000X = data.CreateAggregatedSnapshot(1000.0 * step);
		}
		/// <summary>
		/// Picks the highest threshold not above level. For example, 250 gives the 100X data, 1000
		/// or more gives the 1000X data, and anything below 10, including zero and negative values,
		/// gives the source data.
		/// </summary>
		public VolumeAnalysisData GetForLevel(int level)
		{
			if (level >= 1000)
			{
				return Agregate1000X;
			}
			if (level >= 100)
			{
				return Agregate100X;
			}
			if (level >= 10)
			{
				return Agregate10X;
			}
			return Agregate1X;
		}
	}
}
