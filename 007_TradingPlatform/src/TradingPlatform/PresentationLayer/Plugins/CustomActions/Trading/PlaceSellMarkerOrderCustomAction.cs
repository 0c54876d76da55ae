namespace TradingPlatform.PresentationLayer.Plugins.CustomActions.Trading
{
    using System.Collections.Generic;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions;
    using TradingPlatform.PresentationLayer.Plugins.CustomActions;
    using TradingPlatform.PresentationLayer.Plugins.OrderEntry.CustomActions;

    /// <summary>
    /// CustomAction representing order sending that can be triggered by various chart actions (e.g. clicking a certain price or time bar or a chart's empty space).
    /// </summary>
    internal class PlaceSellMarkerOrderCustomAction : PlaceMarkerOrderCustomAction
    {
        /// <inheritdoc cref="CustomAction.Type"/>
        public override CustomActionType Type => CustomActionType.PlaceSellMarkerOrder;

        /// <inheritdoc cref="PlaceMarkerOrderCustomAction.Side"/>
        protected override Side Side => Side.Sell;

        /// <param name="context"><inheritdoc cref="CustomAction(CustomAction)" path="/param"/></param>
        public PlaceSellMarkerOrderCustomAction(ICustomActionContext context)
            : base(context)
        {
        }

        /// <inheritdoc cref="CustomAction(CustomAction)" />
        private PlaceSellMarkerOrderCustomAction(PlaceSellMarkerOrderCustomAction origin)
            : base(origin)
        {
        }

        /// <inheritdoc cref="object.Clone"/>
        public override object Clone() => new PlaceSellMarkerOrderCustomAction(this);

        /// <inheritdoc cref="CustomAction.DefaultSettings"/>
        public static new IList<SettingItem> DefaultSettings
        {
            get
            {
                // Starts from CustomActionBase defaults so the repeat-on-click flag is included
                // before the sell-specific items are added.
                IList<SettingItem> settings = CustomActionBase.DefaultSettings;
                // The order setting is created with 1d as its argument; its meaning is set by
                // PlaceMarkerOrderCustomAction.CreateOrderSetting.
                settings.Add(new SettingItemInteger(Strings.AtomicName, 23));
                settings.Add(PlaceMarkerOrderCustomAction.CreateOrderSetting(1d));
                return settings;
            }
        }
    }
}
