/*
 * Custom action row for an order-entry action, showing a settings button and a label that
 * summarises the configured order. The OrderEntryModel's settings live in the shared settings
 * holder under the OrderEntryModel key. The constructor restores them and the Model setter writes
 * them back. Clicking the button fills in defaults and opens the order entry plugin with a model
 * built from this one plus a callback. The callback stores the edited model, refreshes the label
 * and raises the value-changed notification.
 */
namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.CustomActions
{

    internal partial class OrderEntryCustomActionTemplateViewController : CustomActionTemplateViewController
    {
        readonly ButtonViewController SettingsButton;
        readonly LabelViewController ValueLabel;
        OrderEntryModel model;

        OrderEntryModel Model
        {
            get => this.model;
            set
            {
                this.model = value;
                // Every assignment through the property persists the settings list, keeping holder
                // and model in step; assigning the field directly, as the constructor does, writes
                // nothing.
                this.settingsHolder[LocalIdentifiers.OrderEntryModel].Value = this.model.Settings;
            }
        }

        public OrderEntryCustomActionTemplateViewController(IHtmlBindable bindedObject, CustomActionType actionType, ActionWrapper actionWrapper, string parentId = null)
            : base(bindedObject, strategiesPlace, actionType, actionWrapper, parentId)
        {
            this.SettingsButton = new ButtonViewController(this.BindedObject, this.ElementId + LocalIdentifiers.WebhookActionSettingsButton);
            this.ValueLabel = new LabelViewController(this.BindedObject, this.ElementId + strategyModel);

            // When the stored value is not a setting list, the model stays null. Update then does
            // nothing and the label shows the not-configured text.
            var settings = this.settingsHolder[LocalIdentifiers.OrderEntryModel].Value as IList<SettingItem>;
            if (settings is not null)
            {
                this.model = new OrderEntryModel
                {
                    Settings = settings,
                };
            }
        }

        #region Overrides

        protected override void OnInitialize()
        {
            base.OnInitialize();

            this.SettingsButton.Initialize();
            this.ValueLabel.Initialize();
        }

        protected override void OnPopulate()
        {
            this.SettingsButton.Populate();
            this.ValueLabel.Populate();

            this.Update(false);
            base.OnPopulate();
        }

        #region SubscribeEvents

        protected override void SubscribeEvents()
        {
            base.SubscribeEvents();
            this.SettingsButton.Click += SettingsButton_Click;
        }

        protected override void UnsubscribeEvents()
        {
            base.UnsubscribeEvents();
            this.SettingsButton.Click -= SettingsButton_Click;
        }

        #endregion

        #region Localization

        public override void Localize()
        {
            base.Localize();

            this.UpdateValueLabel();

            if (this.SettingsButton is not null)
                this.SettingsButton.Tooltip = "Order Settings".loc(t: LocalIdentifiers.SettingsResources);
        }

        void UpdateValueLabel()
        {
            // A missing model, missing order parameters or a missing symbol all show the
            // not-configured text; otherwise the order's own message is shown.
            this.ValueLabel.Text = (this.Model?.OrderParameters?.Symbol is null)
                ? Custom.strategyNotConfigured.loc(t: strategiesPlace)
                : this.Model.OrderParameters.Message;
        }

        #endregion

        #endregion

        void SettingsButton_Click(object sender, EventArgs e)
        {
            this.Update(true);
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
            {
                Name = ActionNames.orderEntry,
                Parameters = new PluginParameters
                {
                    { PluginParameters.CustomModel, new OrderEntryModel(this.Model) },
                    { LocalIdentifiers.Callback, new Action<OrderEntryModel>(this.OrderEntryModelChanged) }
                }
            });
        }

        void Update(bool reloadModel)
        {
            if (this.Model is null)
                return;

            // Symbol and account are looked up again through Core by their info, and the instances
            // Core returns replace the ones held in the model.
            if (this.Model.OrderParameters.Symbol is not null)
                this.Model.OrderParameters.Symbol = Core.Instance.GetSymbol(this.Model.OrderParameters.Symbol.CreateInfo());

            if (this.Model.OrderParameters.Account is not null)
                this.Model.OrderParameters.Account = Core.Instance.GetAccount(this.Model.OrderParameters.Account.CreateInfo());

            if (reloadModel)
            {
                // Example: with no symbol saved, the first of Core.Instance.Symbols is taken, then
                // its default account, then its first allowed order type. If Core has no symbols,
                // all three stay unset.
                if (this.Model.OrderParameters.Symbol is null)
                    this.Model.OrderParameters.Symbol = Core.Instance.Symbols.FirstOrDefault();

                if (this.Model.OrderParameters.Account is null && this.Model.OrderParameters.Symbol is not null)
                    this.Model.OrderParameters.Account = this.Model.OrderParameters.Symbol.GetDefaultAccount();

                if (string.IsNullOrEmpty(this.Model.OrderParameters.OrderTypeId) && this.Model.OrderParameters.Symbol is not null)
                    this.Model.OrderParameters.OrderTypeId = this.Model.OrderParameters.Symbol.GetAlowedOrderTypes(OrderTypeUsage.Order)?.FirstOrDefault()?.Id;
            }
        }

        void OrderEntryModelChanged(OrderEntryModel newModel)
        {
            // The model swap, label update and notification run in a task started by Task.Run
            // rather than on the caller's thread.
            Task.Run(() =>
            {
                // A null result keeps the current model but still refreshes the label and raises
                // the change.
                if (newModel is not null)
                    this.Model = new OrderEntryModel(newModel);

                this.UpdateValueLabel();
                this.OnValueChanged(this);
            });
        }
    }
}
