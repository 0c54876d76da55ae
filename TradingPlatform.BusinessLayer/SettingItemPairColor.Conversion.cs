namespace TradingPlatform.BusinessLayer
{
    public partial class SettingItemPairColor
    {
        /// <summary>The item's pair of colours (the TPO settings read an edited pair by casting the item).</summary>
        public static explicit operator PairColor(SettingItemPairColor item) => item?.Value as PairColor;
    }
}
