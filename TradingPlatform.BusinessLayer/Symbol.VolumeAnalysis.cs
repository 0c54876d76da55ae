namespace TradingPlatform.BusinessLayer
{
    // The chart's volume-analysis members of a symbol.
    public partial class Symbol
    {
        /// <summary>What the symbol's volume counts (quantity, ticks, quote currency…), from its message.</summary>
        public SymbolVolumeType VolumeType { get; internal set; }

        /// <summary>The smallest price step volume analysis may group levels by (NaN: no limit).</summary>
        public double MinVolumeAnalysisTickSize { get; set; } = double.NaN;

        /// <summary>How volume analysis finds a trade's side for this symbol: by the tick direction where the symbol says
        /// so, else by the trade's aggressor flag (the two ways the volume analysis calculates).</summary>
        public DeltaCalculationType GetDeltaCalculationTypeForVolumeAnalysis() =>
            this.DeltaCalculationType == DeltaCalculationType.TickDirection ? DeltaCalculationType.TickDirection : DeltaCalculationType.AggressorFlag;
    }
}
