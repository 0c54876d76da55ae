namespace TradingPlatform.BusinessLayer;

public static class IndicatorBypass
{
    /// <summary>
    /// An indicator that can be set to pass its bars by without working them out (bypass mode). The chart switches the
    /// built-in power indicators' bypass off when it opens (Chart's constructor).
    /// </summary>
    public abstract class BypassableIndicator : Indicator
    {
        public bool IsBypassed { get; private set; }

        public void ConfigureBypassMode(bool bypass) => this.IsBypassed = bypass;

        protected sealed override void OnUpdate(UpdateArgs args)
        {
            if (!this.IsBypassed)
                this.OnUpdateNotBypassed(args);
        }

        protected abstract void OnUpdateNotBypassed(UpdateArgs args);
    }
}
