namespace TradingPlatform.BusinessLayer
{
    // The chart files' name for telling the editors that a setting changed beyond its value.
    public abstract partial class SettingItem
    {
        public void Update() => this.OnUpdated();
    }
}
