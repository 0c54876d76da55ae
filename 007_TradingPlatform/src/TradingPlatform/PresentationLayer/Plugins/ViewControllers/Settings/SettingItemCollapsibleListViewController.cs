/*
 * Base controller for settings shown as a collapsible list with a header label, a toggle button
 * and an add-item button, all with ids built from this controller's ElementId. Clicking the toggle
 * flips isToggled and adds or removes a CSS class on the root element to match it. Clicking add
 * calls the toggle handler only while isToggled is true, which returns the list to its untoggled
 * state. Both handlers are virtual so subclasses can extend them, and the buttons' click handlers
 * are wired and removed in SubscribeEvents and UnsubscribeEvents.
 */
namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers.Settings {
    using global::TradingPlatform.BusinessLayer;
    using global::TradingPlatform.PresentationLayer.Plugins;
    using global::TradingPlatform.PresentationLayer.Plugins.ViewControllers;

    internal class SettingItemCollapsibleListViewController : SettingItemViewController {
        protected readonly ButtonViewController toggleButton;
        protected readonly ButtonViewController addItemButton;
        protected readonly LabelViewController headerLabel;
        /// <summary>
        /// Starts false. The root class is present exactly when this is true, as long as the flag
        /// is changed only through OnToggleButtonClick.
        /// </summary>
        protected bool isToggled;

        public SettingItemCollapsibleListViewController(IHtmlBindable bindedObject, 
            SettingItem settingItem, 
            string classes, 
            string parentId = null) 
            : base(bindedObject, 
                  settingItem, 
                  classes, 
                  parentId) 
        {
            this.toggleButton = new ButtonViewController(bindedObject, 
                ElementId + g.qf.냀냌());

            this.addItemButton = new ButtonViewController(bindedObject, 
                ElementId + g.qf.냀냷());

            this.headerLabel = new LabelViewController(bindedObject, 
                ElementId + g.qf.냀낱());
        }

        protected override void OnInitialize() {
            base.OnInitialize();

            // The null checks are defensive, since the constructor always assigns all three
            // children.
            this.toggleButton?.Initialize();
            this.addItemButton?.Initialize();
            this.headerLabel?.Initialize();
        }        

        protected override void OnPopulate() {
            base.OnPopulate();
        
            this.toggleButton?.Populate();
            this.addItemButton?.Populate();
            this.headerLabel?.Populate();
        }

        protected override void SubscribeEvents() {
            base.SubscribeEvents();

            this.toggleButton.Click += OnToggleButtonClick;
            this.addItemButton.Click += OnAddItemButtonClick;
        }

        protected override void UnsubscribeEvents() {
            base.UnsubscribeEvents();

            this.toggleButton.Click -= OnToggleButtonClick;
            this.addItemButton.Click -= OnAddItemButtonClick;
        }

        public override void Dispose() {
            base.Dispose();

            this.toggleButton?.Dispose();
            this.addItemButton?.Dispose();
            this.headerLabel?.Dispose();
        }

        protected virtual void OnToggleButtonClick(object sender, System.EventArgs e) {
            this.isToggled = !this.isToggled;
            // For example, a first click turns false into true and adds the class, and a second
            // click removes it again.
            BindedObject.UpdateHtml(this.ElementId,
                this.isToggled ? HtmlAction.AddClass : HtmlAction.RemoveClass,
                g.qf.냀내()
                );
        }

        protected virtual void OnAddItemButtonClick(object sender, System.EventArgs e) {
            if (this.isToggled) {
                // Passes null sender and event arguments, so overrides of the toggle handler must
                // not depend on either.
                this.OnToggleButtonClick(null, null);
            }
        }
    }
}
