/*
 * Custom action row for placing a buy market order, with one numeric quantity editor bound to the
 * Request_Quantity setting. OnInitialize copies the setting's limits onto the editor and
 * subscribes to its changes. OnPopulate loads the stored quantity. Every edit writes the value
 * back to the setting and raises the value-changed notification.
 */
namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.CustomActions
{
    internal class PlaceBuyMarketOrderCustomActionTemplateViewController : CustomActionTemplateViewController
    {
        const string strategyName = "place_buy_market_order";
        const string requestQuantityProperty = "Request_Quantity";
        const string quantityElementId = "quantity_numeric";

        NumericViewController QuantityNumeric;

        public PlaceBuyMarketOrderCustomActionTemplateViewController(IHtmlBindable bindedObject, CustomActionType actionType, ActionWrapper actionWrapper, string parentId = null)
            : base(bindedObject, ActionNames.placeBuyMarket, actionType, actionWrapper, parentId)
        {
            this.QuantityNumeric = new NumericViewController(this.BindedObject, this.ElementId + quantityElementId);
        }

        #region Overrides

        protected override void OnInitialize()
        {
            base.OnInitialize();

            this.QuantityNumeric.Initialize();
            // Limits are applied only when the setting exists as a SettingItemDouble; otherwise
            // the editor keeps its own defaults.
            if (this.settingsHolder.TryGetValue(requestQuantityProperty, out var valueItem) && valueItem is SettingItemDouble valueSettingItemDouble)
            {
                this.QuantityNumeric.Minimum = (decimal)valueSettingItemDouble.Minimum;
                this.QuantityNumeric.Increment = (decimal)valueSettingItemDouble.Increment;
                this.QuantityNumeric.DecimalPlaces = valueSettingItemDouble.DecimalPlaces;
            }
            this.QuantityNumeric.ValueChanged += this.QuantityNumeric_ValueChanged;
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();

            // Unlike initialization, this step casts without checks, so the setting must be a
            // SettingItemDouble holding a double or the casts throw.
            this.QuantityNumeric.Value = (decimal)(double)((SettingItemDouble)this.settingsHolder[requestQuantityProperty]).Value;
        }

        protected override void UpdateEnability()
        {
            // The row's enabled state is mirrored onto the editor before the base update runs.
            this.QuantityNumeric.Enabled = this.Enabled;
            base.UpdateEnability();
        }

        #endregion

        void QuantityNumeric_ValueChanged(ViewController sender)
        {
            this.settingsHolder[requestQuantityProperty].Value = (double)(double)this.QuantityNumeric.Value;
            this.OnValueChanged(null);
        }
    }
}
