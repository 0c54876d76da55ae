/*
 * Chooses which coloring setting applies to a volume analysis field and builds the list of
 * coloring settings shown to the user. It keeps the base manager's settings and adds two more: one
 * for trade-count fields and one for the plain Delta field. GetColoringSetting sends fields to
 * these two by their summary type and otherwise falls back to the base choice.
 */
namespace TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.Coloring
{
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.Coloring.Levels;
    using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.Summary;
    using TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.Utils;
    using System.Collections.Generic;

    internal class ColoringManager : ColoringManagerBase
    {
        /// <summary>
        /// Coloring levels used for every field whose summary type is Trades.
        /// </summary>
        private readonly InfoLevelColoringSetting _netColoringSetting;

        /// <summary>
        /// Coloring levels split into a negative and a positive zone, used only for the Delta
        /// field.
        /// </summary>
        private readonly InfoLevelDeltaPositivityColoringSetting _totalColoringSetting;

        protected override bool AllowGradientMode { get; } = false;

        public ColoringManager()
        {
            // Both settings join the combined list kept by the base class, each with nine digits
            // of numeric precision.
            _customizableSettingsCombined.Add(_netColoringSetting = new InfoLevelColoringSetting("Net for each node") { NumericPrecision = 9 });
            _customizableSettingsCombined.Add(_totalColoringSetting = new InfoLevelDeltaPositivityColoringSetting("Total for each node") { NumericPrecision = 9 });
        }

        /// <summary>
        /// Sets the visibility relation of each extra setting before appending it to the base list,
        /// so each one shows only for the fields its relation names. The trade and
        /// allFieldsWithoutNoneDelta relations are not passed to the base.
        /// </summary>
        public IList<SettingItem> GetTypedSettings(SettingItemRelationVisibility volumeRelation, SettingItemRelationVisibility deltaRelation, SettingItemRelationVisibility tradeRelation, SettingItemRelationVisibility allFieldsWithoutNoneDelta, SettingItemRelationVisibility none, SettingItemSeparatorGroup separatorGroup)
        {
            var result = base.GetTypedSettings(volumeRelation, deltaRelation, none, separatorGroup);

            _netColoringSetting.Relation = tradeRelation;
            _netColoringSetting.SeparatorGroup = separatorGroup;

            result.AddRange(_netColoringSetting.Settings);

            _totalColoringSetting.Relation = allFieldsWithoutNoneDelta;
            _totalColoringSetting.SeparatorGroup = separatorGroup;

            result.AddRange(_totalColoringSetting.Settings);

            return result;
        }

        protected override ColoringSettingBase GetColoringSetting(VolumeAnalysisField field)
        {
            // For example, a Trades-type field gets the net setting and Delta gets the total
            // setting. Any other Delta-type field breaks out of the switch and gets the base
            // setting.
            switch (VolumeProfileUtils.GetTimeSummaryType(field))
            {
                case TimeSummaryType.Trades:
                    return _netColoringSetting;
                case TimeSummaryType.Delta:
                    if (field == VolumeAnalysisField.Delta)
                        return _totalColoringSetting;
                    break;
            }

            return base.GetColoringSetting(field);
        }
    }
}
