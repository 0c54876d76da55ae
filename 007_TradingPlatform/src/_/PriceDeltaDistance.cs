namespace 냣
{
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Utils;
    using TradingPlatform.PresentationLayer.Plugins;

    class PriceDeltaDistance : 냣냎
    {
        protected override string LabelText => nameof(TimeRiskDistance);

        public PriceDeltaDistance(냣냶 tool) : base(tool) { }

        protected override string 낿(너.MeasureData measure)
        {
            return measure.Symbol.FormatPrice(measure.PriceDelta);
        }
    }
}
