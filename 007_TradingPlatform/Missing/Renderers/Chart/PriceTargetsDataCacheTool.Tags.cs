// Chart centre: the setting names of the price-targets tool, absent from its file. The base tool's line
// setting is the one its own settings make (Constants.Line); the tool's own names are held hidden: markers.
using Constants = TradingPlatform.PresentationLayer.Plugins.Constants;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public partial class PriceTargetsDataCacheTool
    {
        /// <summary>The base tool's line options (colour, style, width).</summary>
        private const string line1 = Constants.Line;
        /// <summary>A separate line-width setting; the base tool makes none, so nothing is found under it.</summary>
        private const string line2 = "{PriceTargetsDataCacheTool.line2}";
        private const string lineColor = "{PriceTargetsDataCacheTool.lineColor}";
        private const string areaColor = "{PriceTargetsDataCacheTool.areaColor}";
        private const string QuoteLabelFont = "{PriceTargetsDataCacheTool.QuoteLabelFont}";
        private const string selectedModeTag = "{PriceTargetsDataCacheTool.selectedModeTag}";
        private const string volumeAssetsTag = "{PriceTargetsDataCacheTool.volumeAssetsTag}";
        private const string labelsViewTag = "{PriceTargetsDataCacheTool.labelsViewTag}";
        private const string alwaysShowStatsTag = "{PriceTargetsDataCacheTool.alwaysShowStatsTag}";
        private const string labelsPositionTag = "{PriceTargetsDataCacheTool.labelsPositionTag}";
        private const string entryPositionTag = "{PriceTargetsDataCacheTool.entryPositionTag}";
        private const string tpPriceLevelTag = "{PriceTargetsDataCacheTool.tpPriceLevelTag}";
        private const string slPriceLevelTag = "{PriceTargetsDataCacheTool.slPriceLevelTag}";
        private const string useAccountBalanceTag = "{PriceTargetsDataCacheTool.useAccountBalanceTag}";
        private const string customBalanceTag = "{PriceTargetsDataCacheTool.customBalanceTag}";
        private const string riskUnitTag = "{PriceTargetsDataCacheTool.riskUnitTag}";
        private const string riskValueTag = "{PriceTargetsDataCacheTool.riskValueTag}";
    }
}
