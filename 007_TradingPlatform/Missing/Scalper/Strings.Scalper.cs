// The scalper's members of the hidden string holder Strings (texts absent): each is a marker made from its own name.
namespace TradingPlatform.PresentationLayer.Plugins
{
    internal static partial class Strings
    {
        public const string DisplayColumns = "{Strings.DisplayColumns}";
        public const string ScalperShowVWAP = "{Strings.ScalperShowVWAP}";
        public const string Status = "{Strings.Status}";
        public const string Aggregation = "{Strings.Aggregation}";
        public const string ChartVwapDimension = "{Strings.ChartVwapDimension}";
        public const string VWAPCriteria = "{Strings.VWAPCriteria}";
        public const string VWAPAppearence = "{Strings.VWAPAppearence}";
        public const string VwapChartSettings = "{Strings.VwapChartSettings}";
        public const string GeneralSettingsName = "{Strings.GeneralSettingsName}";
        public const string GeneralTab = "{Strings.GeneralTab}";
        public const string ModelSixtyFourName = "{Strings.ModelSixtyFourName}";
        public const string ModelTab = "{Strings.ModelTab}";
        public const string NoDataPlural = "{Strings.NoDataPlural}";
        public const string NoDataSingular = "{Strings.NoDataSingular}";
        public const string SettingBuyColor = "{Strings.SettingBuyColor}";
        public const string SettingDisplayMode = "{Strings.SettingDisplayMode}";
        public const string SettingLossColor = "{Strings.SettingLossColor}";
        public const string SettingOrderToggle = "{Strings.SettingOrderToggle}";
        public const string SettingPlacementMode = "{Strings.SettingPlacementMode}";
        public const string SettingProfitColor = "{Strings.SettingProfitColor}";
        public const string SettingQuantityPriceDisplayMode = "{Strings.SettingQuantityPriceDisplayMode}";
        public const string SettingSecondUnitType = "{Strings.SettingSecondUnitType}";
        public const string SettingSellColor = "{Strings.SettingSellColor}";
        public const string SettingShowLabel = "{Strings.SettingShowLabel}";
        public const string SettingShowOrderLiquidationPrice = "{Strings.SettingShowOrderLiquidationPrice}";
        public const string SettingShowUnit = "{Strings.SettingShowUnit}";
        public const string SettingUnitType = "{Strings.SettingUnitType}";
        public const string SettingsLabelFont = "{Strings.SettingsLabelFont}";
        public const string SettingsValueFont = "{Strings.SettingsValueFont}";
    }
}
