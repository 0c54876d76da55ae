namespace TradingPlatform.BusinessLayer
{
    public partial class SettingItemRelationVisibility
    {
        /// <summary>Shows the dependent setting while the parent's value is NOT one of the given values (the
        /// chart's custom-sessions selector, hidden while the default sessions are chosen).</summary>
        public bool IsInverse { get; set; }
    }
}
