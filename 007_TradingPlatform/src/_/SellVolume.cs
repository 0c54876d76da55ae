/*
 * Adds up the SellVolume total of each measured bar through VolumeAnalysisFieldMetric, tagging the
 * sum with VolumeAnalysisField.SellVolume.
 */
namespace 냤
{
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Plugins;
    using 넎;

    class SellVolume : VolumeAnalysisFieldMetric
    {
        protected override string LabelText => nameof(SellVolume);
        protected override VolumeAnalysisField VolumeAnalysisField => VolumeAnalysisField.SellVolume;

        public SellVolume(냣.RulerDefinition tool) : base(tool) { }

        protected override double? GetValue(VolumeAnalysisData data)
        {
            // Missing data or totals give null, which the base loop counts as zero.
            return (double?)data?.Total?.SellVolume;
        }
    }
}
