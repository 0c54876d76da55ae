namespace TradingPlatform.BusinessLayer;

// The chart's two shared power indicators (Chart's constructor takes them out of bypass mode). Their own calculations
// are in no file of the repository; each plots what its name says: a bar's volume, a bar's number of trades.
public sealed partial class BuiltInIndicators
{
    public static class PowerVolumes
    {
        public static Indicator Instance { get; } = new PowerIndicator("Power volumes", PriceType.Volume);
    }

    public static class PowerTrades
    {
        public static Indicator Instance { get; } = new PowerIndicator("Power trades", PriceType.Ticks);
    }

    private sealed class PowerIndicator : IndicatorBypass.BypassableIndicator
    {
        private readonly PriceType priceType;

        public PowerIndicator(string name, PriceType priceType)
        {
            this.priceType = priceType;
            this.Name = name;
            this.AddLineSeries(name, System.Drawing.Color.Orange, 1, LineStyle.Histogram);
        }

        protected override void OnUpdateNotBypassed(UpdateArgs args) => this.SetValue(this.GetPrice(this.priceType));
    }
}
