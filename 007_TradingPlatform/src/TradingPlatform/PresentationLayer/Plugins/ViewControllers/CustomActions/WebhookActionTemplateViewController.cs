/*
 * Custom action row for sending a webhook, showing only a settings button. The button opens the
 * custom action editor plugin in a settings window and passes it a WebhookActionSettingsHandler
 * that wraps this row's own settings holder. Settings the editor writes back therefore land
 * directly in this action's settings, for keys the holder already has.
 */
namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.CustomActions
{

    public class WebhookActionTemplateViewController : CustomActionTemplateViewController
    {
        readonly WebhookActionSettingsHandler SettingsHandler;
        readonly ButtonViewController SettingsButton;

        public WebhookActionTemplateViewController(IHtmlBindable bindedObject, CustomActionType actionType, ActionWrapper actionWrapper, string parentId = null)
            : base(bindedObject, ActionNames.sendWebhook, actionType, actionWrapper, parentId)
        {
            this.SettingsButton = new ButtonViewController(this.BindedObject, this.ElementId + LocalIdentifiers.WebhookActionSettingsButton);
            // The handler keeps this holder itself, so edits made through it change this row's
            // settings.
            this.SettingsHandler = new WebhookActionSettingsHandler(this.settingsHolder);
        }

        #region Overrides

        protected override void OnInitialize()
        {
            base.OnInitialize();

            this.SettingsButton.Initialize();
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();

            this.SettingsButton.Populate();
        }

        #region Localization

        public override void Localize()
        {
            base.Localize();

            if (this.SettingsButton is not null)
                this.SettingsButton.Tooltip = "Settings".loc(t: LocalIdentifiers.SettingsResources);
        }

        #endregion

        protected override void SubscribeEvents()
        {
            base.SubscribeEvents();

            this.SettingsButton.Click += this.SettingsButton_Click;
        }

        protected override void UnsubscribeEvents()
        {
            base.UnsubscribeEvents();

            this.SettingsButton.Click -= this.SettingsButton_Click;
        }

        #endregion

        void SettingsButton_Click(object sender, EventArgs e)
        {
            // Nothing is copied back when the click is handled; the editor works on the shared
            // holder through the handler.
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
            {
                Name = ActionNames.customActionEditor,
                Marker = this.ElementId,
                Parameters = new PluginParameters
                {
                    { LocalIdentifiers.CustomizableComponent, this.SettingsHandler }
                }.Add(PluginParameters.Window, PluginWindow.Settings),
            });
        }

    }
}
