/*
 * Edits one custom hotkey in an HTML-bound view. It builds a check box, a text box and two buttons
 * whose element ids extend this item's ElementId, and fills them from the hotkey on populate. User
 * edits to the active flag and the name are written straight back to the hotkey object. The remove
 * and item clicks are raised as events for the owner to handle, and the settings button sends an
 * application command that opens a plugin with the hotkey as a parameter. Disposing removes the
 * item's element from the page.
 */
namespace TradingPlatform.PresentationLayer.Plugins.Hotkeys
{
    using System;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Plugins.Hotkeys.Custom;
    using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
    using 넎;

    internal class CustomHotkeyEditViewController : HotkeyItemViewController
    {
        internal const string StrategyClass = "strategy",
            SelectClass = "select",
            WarningClass = "warning",
            WithButtonClass = "withButton";
        private readonly CustomHotkeyInformation hotkey;
        protected readonly CheckBoxViewController activeCheckBox;
        protected readonly TextBoxViewController nameTextBox;
        protected readonly ButtonViewController settingsButton,
            removeButton;

        public CustomHotkeyEditViewController(IHtmlBindable bindedObject, CustomHotkeyInformation hotkey, string elementName = "customHotkeyItem", string cssClass = null)
            : base(bindedObject, hotkey, elementName, cssClass)
        {
            this.hotkey = hotkey;

            // Each child id is this item's ElementId plus a suffix, so several hotkey items can
            // sit on one page without their child ids clashing.
            activeCheckBox = new CheckBoxViewController(bindedObject, this.ElementId + g.qf.너넆());
            nameTextBox = new TextBoxViewController(bindedObject, this.ElementId + g.qf.너냻(), false);
            settingsButton = new ButtonViewController(bindedObject, this.ElementId + g.qf.냣냒());
            removeButton = new ButtonViewController(bindedObject, this.ElementId + g.qf.너냠());
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();

            activeCheckBox.Initialize();
            nameTextBox.Initialize();
            settingsButton.Initialize();
            removeButton.Initialize();
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();

            activeCheckBox.Checked = hotkey.IsActive;
            activeCheckBox.Populate();
            // UpdateState runs after the check box is filled. It sets the settings button's
            // enabled state and toggles a class on a child element from HasErrors.
            UpdateState();

            nameTextBox.Text = hotkey.Name;
            nameTextBox.Populate();

            // Enabled is set again right before Populate, so the button is pushed with the current
            // HasSettings value.
            settingsButton.Enabled = hotkey.HasSettings;
            settingsButton.Populate();

            removeButton.Populate();
        }

        protected override void SubscribeEvents()
        {
            base.SubscribeEvents();

            activeCheckBox.ValueChanged += OnActiveCheckBoxValueChanged;
            nameTextBox.OnTextChanged += OnNameTextChanged;
            settingsButton.Click += OnSettingsButtonClick;
            removeButton.Click += OnRemoveButtonClick;

            // This handler is registered directly on the bound object, not through a child
            // controller, so UnsubscribeEvents must remove it with the same id and event name.
            this.BindedObject.AddEventHandler(this.ElementId + g.qf.냖넁(), g.qf.너났(), OnItemClick, true, g.qf.낰냮());
        }

        protected override void 낿(string strategyName)
        {
            // The override passes strategyName with an extra string appended, and 낒 below appends
            // the same value, so both calls reach the base with matching names.
            base.낿(strategyName + g.qf.냞낿());
        }

        protected override void UnsubscribeEvents()
        {
            base.UnsubscribeEvents();

            activeCheckBox.ValueChanged -= OnActiveCheckBoxValueChanged;
            nameTextBox.OnTextChanged -= OnNameTextChanged;
            settingsButton.Click -= OnSettingsButtonClick;
            removeButton.Click -= OnRemoveButtonClick;

            this.BindedObject.RemoveEventHandler(this.ElementId + g.qf.냖넁(), g.qf.너났(), OnItemClick);
        }

        protected override void 낒(string strategyName)
        {
            base.낒(strategyName + g.qf.냞낿());
        }

        public override void Dispose()
        {
            base.Dispose();
            // The base dispose runs first, then the item's own element is removed from the page.
            // The empty string is only the payload that RemoveElement needs.
            this.BindedObject.UpdateHtml(this.ElementId, HtmlAction.RemoveElement, string.Empty);
        }

        private void OnActiveCheckBoxValueChanged(ViewController vc)
        {
            // Changes are written through at once with no validation or undo, so the hotkey object
            // always mirrors the controls.
            hotkey.IsActive = activeCheckBox.Checked;
        }

        private void OnNameTextChanged()
        {
            hotkey.Name = nameTextBox.Text;
        }

        protected virtual void OnSettingsButtonClick(object sender, EventArgs e)
        {
            // The settings handler checks HasSettings itself and does nothing when it is false, so
            // it cannot rely on the button's disabled state alone.
            if (!hotkey.HasSettings)
                return;

            // Marker carries this item's ElementId, which links the opened plugin to this hotkey
            // row.
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
            {
                Name = g.qf.낤넁(),
                Marker = this.ElementId,
                Parameters = new PluginParameters(g.qf.낤넏(), hotkey).Add(g.qf.냵(), GetSettingsTitle())
            });
        }

        private void OnRemoveButtonClick(object sender, EventArgs e)
        {
            // With no subscriber the click is silently ignored. The removed hotkey is passed so
            // the owner knows which item to drop.
            RemoveClicked?.Invoke(hotkey);
        }

        private void OnItemClick(string s, object o)
        {
            ItemClicked?.Invoke();
        }

        internal event Action ItemClicked;

        internal event Action<CustomHotkeyInformation> RemoveClicked;

        protected virtual string GetSettingsTitle()
        {
            // The title is a fixed prefix, then the current name, then a fixed suffix. An empty
            // name leaves only the two fixed parts.
            return g.qf.냷() + hotkey.Name + g.qf.냖넏();
        }

        /// <summary>
        /// This method is protected so subclasses can refresh the button and the error class after
        /// the hotkey changes. HasErrors true adds the class and false removes it.
        /// </summary>
        protected void UpdateState()
        {
            settingsButton.Enabled = hotkey.HasSettings;
            BindedObject.UpdateHtml(ElementId + g.qf.냖냧(), hotkey.HasErrors ? HtmlAction.AddClass : HtmlAction.RemoveClass, g.qf.냎낷());
        }
    }
}
